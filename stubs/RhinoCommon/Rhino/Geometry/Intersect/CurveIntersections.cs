// Stand-in for the host's list of curve intersection events.
using System.Collections;
using System.Collections.Generic;

namespace Rhino.Geometry.Intersect
{
  /// <summary>
  /// Keeps the events in a managed list, and its Dispose does nothing, unlike the library's
  /// version, whose Dispose frees the native event array the events were read from.
  /// </summary>
  public class CurveIntersections : IList<IntersectionEvent>, System.IDisposable
  {
    readonly List<IntersectionEvent> m_events;
    internal CurveIntersections(IEnumerable<IntersectionEvent> events) { m_events = new List<IntersectionEvent>(events); }
    public int Count => m_events.Count;
    public IntersectionEvent this[int index] { get { return m_events[index]; } set { throw new System.NotSupportedException(); } }
    public bool IsReadOnly => true;
    public int IndexOf(IntersectionEvent item) { return m_events.IndexOf(item); }
    public bool Contains(IntersectionEvent item) { return m_events.Contains(item); }
    public void CopyTo(IntersectionEvent[] array, int arrayIndex) { m_events.CopyTo(array, arrayIndex); }
    void IList<IntersectionEvent>.Insert(int index, IntersectionEvent item) { throw new System.NotSupportedException(); }
    void IList<IntersectionEvent>.RemoveAt(int index) { throw new System.NotSupportedException(); }
    void ICollection<IntersectionEvent>.Add(IntersectionEvent item) { throw new System.NotSupportedException(); }
    void ICollection<IntersectionEvent>.Clear() { throw new System.NotSupportedException(); }
    bool ICollection<IntersectionEvent>.Remove(IntersectionEvent item) { throw new System.NotSupportedException(); }
    public IEnumerator<IntersectionEvent> GetEnumerator() { return m_events.GetEnumerator(); }
    IEnumerator IEnumerable.GetEnumerator() { return GetEnumerator(); }
    public void Dispose() { }
  }
}
