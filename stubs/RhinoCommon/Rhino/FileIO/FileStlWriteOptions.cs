// Stand-in for the host's STL export options.
using Rhino.Collections;

namespace Rhino.FileIO
{
  public class FileStlWriteOptions
  {
    public bool BinaryFile { get; set; } = true;
    public bool ExportOpenObjects { get; set; }
    public Geometry.MeshingParameters MeshingParameters { get; set; } = Geometry.MeshingParameters.Default;
    public ArchivableDictionary ToDictionary() { return WriteOptionsDictionary.From(this); }
  }
}
