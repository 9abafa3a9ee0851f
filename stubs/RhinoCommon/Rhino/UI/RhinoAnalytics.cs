// Stand-in for the host's usage statistics of commands: nothing is sent; the events are kept for this session.
using System.Collections.Generic;

namespace Rhino.UI
{
  public class RhinoAnalytics
  {
    public static RhinoAnalytics Instance { get; } = new RhinoAnalytics();
    readonly List<KeyValuePair<string, string>> m_events = new List<KeyValuePair<string, string>>();
    public void Add(string category, string action) { lock (m_events) m_events.Add(new KeyValuePair<string, string>(category, action)); }
    internal IList<KeyValuePair<string, string>> Events { get { lock (m_events) return m_events.ToArray(); } }
  }
}
