// Stand-in for the host's STL import options.
using Rhino.Collections;

namespace Rhino.FileIO
{
  public class FileStlReadOptions
  {
    /// <summary>Makes one mesh a connected piece of the file.</summary>
    public bool SplitDisjointMeshes { get; set; }
    /// <summary>Merges the triangles' vertices that share a position.</summary>
    public bool Weld { get; set; } = true;
    /// <summary>Names each mesh after the file it came from.</summary>
    public bool UseFileNameAsObjectName { get; set; }
    public ArchivableDictionary ToDictionary() { return WriteOptionsDictionary.From(this); }
  }
}
