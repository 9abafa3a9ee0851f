// Stand-in for a document's viewport user-interface objects.
using System.Collections;
using System.Collections.Generic;

namespace Rhino.UI
{
  public class ViewUserInterfaceCollection : IEnumerable<UserInterfaceObject>
  {
    readonly List<UserInterfaceObject> m_items = new List<UserInterfaceObject>();
    public int Count => m_items.Count;
    readonly Dictionary<UserInterfaceObject, System.Guid> m_groups = new Dictionary<UserInterfaceObject, System.Guid>();
    /// <summary>Adds the object to the views; false when it is null or already there.</summary>
    public bool Add(UserInterfaceObject item) { if (item == null || m_items.Contains(item)) return false; m_items.Add(item); return true; }
    /// <summary>Adds the object as a member of the group, for RemoveByGroupId.</summary>
    public bool Add(UserInterfaceObject item, System.Guid groupId) { if (!Add(item)) return false; m_groups[item] = groupId; return true; }
    /// <summary>Removes the objects added with the group id; answers how many.</summary>
    public int RemoveByGroupId(System.Guid groupId)
    {
      var members = new List<UserInterfaceObject>();
      foreach (var kv in m_groups) if (kv.Value == groupId) members.Add(kv.Key);
      foreach (var m in members) { m_groups.Remove(m); m_items.Remove(m); }
      return members.Count;
    }
    /// <summary>The objects of the type (or derived from it).</summary>
    public T[] Find<T>() where T : UserInterfaceObject { var found = new List<T>(); foreach (var i in m_items) if (i is T t) found.Add(t); return found.ToArray(); }
    public bool Remove(UserInterfaceObject item) { m_groups.Remove(item); return m_items.Remove(item); }
    public void Remove(IEnumerable<UserInterfaceObject> items) { foreach (var i in new List<UserInterfaceObject>(items)) Remove(i); }
    public IEnumerator<UserInterfaceObject> GetEnumerator() { return m_items.GetEnumerator(); }
    IEnumerator IEnumerable.GetEnumerator() { return GetEnumerator(); }
  }
}
