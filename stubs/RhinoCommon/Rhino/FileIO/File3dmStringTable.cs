// Stand-in for the document strings (key and value) of a model file held in memory.
using System.Collections.Generic;

namespace Rhino.FileIO
{
  public class File3dmStringTable
  {
    readonly Dictionary<string, string> m_values = new Dictionary<string, string>();
    internal File3dmStringTable() { }
    public int Count => m_values.Count;
    public void SetString(string key, string value) { if (value == null) m_values.Remove(key); else m_values[key] = value; }
    public string GetValue(string key) { return m_values.TryGetValue(key, out var v) ? v : null; }
  }
}
