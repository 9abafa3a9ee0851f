// Stand-in for a document's viewport user-interface objects.
using System.Collections;
using System.Collections.Generic;

namespace Rhino.UI
{
  public class ViewUserInterfaceCollection : IEnumerable<UserInterfaceObject>
  {
    readonly List<UserInterfaceObject> m_items = new List<UserInterfaceObject>();
    public int Count => m_items.Count;
    public void Add(UserInterfaceObject item) { if (item != null && !m_items.Contains(item)) m_items.Add(item); }
    public bool Remove(UserInterfaceObject item) { return m_items.Remove(item); }
    public void Remove(IEnumerable<UserInterfaceObject> items) { foreach (var i in new List<UserInterfaceObject>(items)) m_items.Remove(i); }
    public IEnumerator<UserInterfaceObject> GetEnumerator() { return m_items.GetEnumerator(); }
    IEnumerator IEnumerable.GetEnumerator() { return GetEnumerator(); }
  }
}
