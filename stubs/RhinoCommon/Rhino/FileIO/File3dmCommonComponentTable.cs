// Stand-in for a component table (materials, linetypes, groups...) of a model file held in memory.
using System;
using System.Collections.ObjectModel;

namespace Rhino.FileIO
{
  public class File3dmCommonComponentTable<T> : Collection<T> where T : DocObjects.ModelComponent
  {
    internal File3dmCommonComponentTable() { }
    public T FindIndex(int index) { foreach (var c in this) if (c != null && c.Index == index) return c; return null; }
    public T FindId(Guid id) { foreach (var c in this) if (c != null && c.Id == id) return c; return null; }
    public T FindName(string name) { foreach (var c in this) if (c != null && string.Equals(c.Name, name, StringComparison.OrdinalIgnoreCase)) return c; return null; }
  }
}
