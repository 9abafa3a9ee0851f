// Stand-in for the host's options for reading a file.
namespace Rhino.FileIO
{
  public class FileReadOptions
  {
    public bool ImportMode { get; set; }
    public bool OpenMode { get; set; } = true;
    public bool NewMode { get; set; }
    public bool InsertMode { get; set; }
    public bool ImportReferenceMode { get; set; }
    public bool BatchMode { get; set; }
    public bool UseScaleGeometry { get; set; }
    public bool ScaleGeometry { get; set; }
  }
}
