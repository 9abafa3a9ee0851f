// Stand-in for the CAD host's list of file types a file plug-in offers.
using System.Collections.Generic;

namespace Rhino.PlugIns
{
  public class FileTypeList
  {
    readonly List<KeyValuePair<string, string[]>> m_types = new List<KeyValuePair<string, string[]>>();

    public FileTypeList() { }
    public FileTypeList(string description, string extension) { AddFileType(description, extension); }

    public int AddFileType(string description, string extension) { return AddFileType(description, new[] { extension }); }
    public int AddFileType(string description, IEnumerable<string> extensions)
    {
      var list = new List<string>();
      foreach (var e in extensions) list.Add(e.TrimStart('*', '.').ToLowerInvariant());
      m_types.Add(new KeyValuePair<string, string[]>(description, list.ToArray()));
      return m_types.Count - 1;
    }

    /// <summary>The extension patterns of each type, joined by ';' ("*.obj").</summary>
    internal string[] Patterns => m_types.ConvertAll(t => string.Join(";", System.Array.ConvertAll(t.Value, e => "*." + e))).ToArray();

    /// <summary>The description of each type.</summary>
    internal string[] Descriptions => m_types.ConvertAll(t => t.Key).ToArray();

    /// <summary>The index of the type with the extension (".pdf" or "pdf"), or -1.</summary>
    internal int IndexOf(string extension)
    {
      var ext = extension.TrimStart('.').ToLowerInvariant();
      for (int i = 0; i < m_types.Count; i++)
        if (System.Array.IndexOf(m_types[i].Value, ext) >= 0) return i;
      return -1;
    }
  }
}
