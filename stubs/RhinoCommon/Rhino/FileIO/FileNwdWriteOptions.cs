// Stand-in for the host's Navisworks export options.
using Rhino.Collections;

namespace Rhino.FileIO
{
  public class FileNwdWriteOptions
  {
    public NavisWorksVersion Version { get; set; } = NavisWorksVersion.v2;
    public Geometry.MeshingParameters MeshingParameters { get; set; } = Geometry.MeshingParameters.Default;

    public ArchivableDictionary ToDictionary() { return WriteOptionsDictionary.From(this); }
  }
}
