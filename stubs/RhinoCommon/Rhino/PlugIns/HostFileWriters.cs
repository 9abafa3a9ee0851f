// Stand-in for the export plug-ins that ship with the host: the file formats the host stand-in writes itself.
using System;
using System.Collections.Generic;
using System.Linq;

namespace Rhino.PlugIns
{
  static class HostFileWriters
  {
    /// <summary>Id, name and extension patterns of each writer (see FileIO.FileObj, FilePly, StlWriter).</summary>
    internal static readonly (Guid Id, string Name, string[] Extensions)[] All =
    {
      (new Guid("5a1a7a8c-3f0e-4c55-9d39-6b0b2f1c0a01"), "Export OBJ", new[] { "*.obj" }),
      (new Guid("5a1a7a8c-3f0e-4c55-9d39-6b0b2f1c0a02"), "Export PLY", new[] { "*.ply" }),
      (new Guid("5a1a7a8c-3f0e-4c55-9d39-6b0b2f1c0a03"), "Export STL", new[] { "*.stl" }),
    };
    internal static bool TryFind(Guid id, out (Guid Id, string Name, string[] Extensions) writer)
    {
      writer = All.FirstOrDefault(x => x.Id == id);
      return writer.Id == id && id != Guid.Empty;
    }
  }
}
