using System.Collections;
using System.Collections.Generic;
using System.Linq;

namespace Rhino.Runtime.Code
{
  /// <summary>
  /// A hash set that threads share under a lock. Each change calls OnHashSetChanged once, outside
  /// the lock.
  /// </summary>
  public class ConcurrentHashSet<T> : IReadOnlyCollection<T>
  {
    readonly object m_lock = new object();
    readonly HashSet<T> m_set;

    public ConcurrentHashSet() => m_set = new HashSet<T>();
    public ConcurrentHashSet(IEnumerable<T> items) => m_set = new HashSet<T>(items);

    public int Count { get { lock (m_lock) return m_set.Count; } }

    public bool Contains(T item) { lock (m_lock) return m_set.Contains(item); }

    public bool Add(T item)
    {
      bool added;
      lock (m_lock) added = m_set.Add(item);
      if (added) OnHashSetChanged();
      return added;
    }

    public bool Remove(T item)
    {
      bool removed;
      lock (m_lock) removed = m_set.Remove(item);
      if (removed) OnHashSetChanged();
      return removed;
    }

    public void Clear()
    {
      lock (m_lock) m_set.Clear();
      OnHashSetChanged();
    }

    /// <summary>
    /// Replaces the contents without raising a change; callers that replace report it themselves.
    /// </summary>
    protected void Reset(IEnumerable<T> items)
    {
      lock (m_lock)
      {
        m_set.Clear();
        m_set.UnionWith(items);
      }
    }

    protected virtual void OnHashSetChanged() { }

    public IEnumerator<T> GetEnumerator()
    {
      T[] items;
      lock (m_lock) items = m_set.ToArray();
      return ((IEnumerable<T>)items).GetEnumerator();
    }

    IEnumerator IEnumerable.GetEnumerator() => GetEnumerator();
  }
}
