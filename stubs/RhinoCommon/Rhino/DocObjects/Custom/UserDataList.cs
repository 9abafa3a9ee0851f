// Stand-in for the host's list of custom user data attached to a geometry or attributes object.
using System;
using System.Collections;
using System.Collections.Generic;

namespace Rhino.DocObjects.Custom
{
  public class UserDataList : IEnumerable<UserData>
  {
    readonly List<UserData> m_items = new List<UserData>();
    internal UserDataList() { }
    public int Count => m_items.Count;
    public UserData this[int index] => m_items[index];
    /// <summary>Attaches the data; a piece already attached is not added twice.</summary>
    public bool Add(UserData userdata)
    {
      if (userdata == null || m_items.Contains(userdata)) return false;
      m_items.Add(userdata);
      return true;
    }
    public bool Remove(UserData userdata) { return m_items.Remove(userdata); }
    /// <summary>The first attached piece of the exact type, or null.</summary>
    public UserData Find(Type userdataType) { return m_items.Find(u => u.GetType() == userdataType); }
    public void Purge() { m_items.Clear(); }
    public IEnumerator<UserData> GetEnumerator() { return m_items.GetEnumerator(); }
    IEnumerator IEnumerable.GetEnumerator() { return GetEnumerator(); }
  }
}
