// Stand-in for the host's document user text table, kept in memory.
using System.Collections.Generic;
using System.Linq;

namespace Rhino.DocObjects.Tables
{
  /// <summary>
  /// Keeps document user text as key and value pairs in a list. Section and entry forms join with a
  /// backslash, and SetString moves a key to the end and marks the document modified.
  /// </summary>
  public class StringTable
  {
    readonly RhinoDoc m_doc;
    readonly List<KeyValuePair<string, string>> m_items = new List<KeyValuePair<string, string>>();
    internal StringTable(RhinoDoc doc) { m_doc = doc; }
    public RhinoDoc Document => m_doc;
    public int Count => m_items.Count;
    public int DocumentUserTextCount => m_items.Count;
    /// <summary>The key at the index; null for an index outside the table, as the host gives.</summary>
    public string GetKey(int i) { return i >= 0 && i < m_items.Count ? m_items[i].Key : null; }
    public string GetValue(int i) { return i >= 0 && i < m_items.Count ? m_items[i].Value : null; }
    public string GetValue(string key) { var i = m_items.FindIndex(kv => kv.Key == key); return i < 0 ? null : m_items[i].Value; }
    public string GetValue(string section, string entry) { return GetValue(section + "\\" + entry); }
    public string SetString(string key, string value)
    {
      var old = GetValue(key);
      Delete(key);
      if (value != null) m_items.Add(new KeyValuePair<string, string>(key, value));
      m_doc.Modified = true;
      return old;
    }
    public string SetString(string section, string entry, string value) { return SetString(section + "\\" + entry, value); }
    public void Delete(string key) { m_items.RemoveAll(kv => kv.Key == key); }
    public void Delete(string section, string entry) { Delete(section + "\\" + entry); }
    public string[] GetSectionNames() { return m_items.Where(kv => kv.Key.Contains("\\")).Select(kv => kv.Key.Substring(0, kv.Key.IndexOf('\\'))).Distinct().ToArray(); }
    public string[] GetEntryNames(string section) { return m_items.Where(kv => kv.Key.StartsWith(section + "\\")).Select(kv => kv.Key.Substring(section.Length + 1)).ToArray(); }
  }
}
