// Stand-in for the host's PLY export options.
using Rhino.Collections;

namespace Rhino.FileIO
{
  public class FilePlyWriteOptions
  {
    public FilePlyWriteOptions() : this(new FileWriteOptions()) { }
    public FilePlyWriteOptions(FileWriteOptions writeOptions) { WriteOptions = writeOptions; }
    public FileWriteOptions WriteOptions { get; set; }
    public bool UseSimpleDialog { get; set; } = true;
    public bool ExportASCII { get; set; } = true;
    public bool ExportDoubles { get; set; }
    public bool ExportNormals { get; set; } = true;
    public bool ExportColors { get; set; }
    public bool ExportMaterial { get; set; }
    public Geometry.MeshingParameters MeshingParameters { get; set; } = Geometry.MeshingParameters.Default;

    public ArchivableDictionary ToDictionary() { return WriteOptionsDictionary.From(this); }
  }
}
