// Stand-in for the CAD host's options for writing a file.
namespace Rhino.FileIO
{
  public class FileWriteOptions : System.IDisposable
  {
    /// <summary>The options hold nothing to release.</summary>
    public void Dispose() { }
    public bool SuppressAllInput { get; set; }
    public bool UpdateDocumentPath { get; set; } = true;
    public bool WriteSelectedObjectsOnly { get; set; }
    public bool WriteGeometryOnly { get; set; }
    public RhinoDoc RhinoDoc { get; set; }
    public bool SuppressDialogBoxes { get; set; }
    public bool IncludeRenderMeshes { get; set; } = true;
    public bool WriteUserData { get; set; } = true;
    public bool IncludeHistory { get; set; } = true;
    public bool IncludePreviewImage { get; set; } = true;
    public int FileVersion { get; set; } = 8;
  }
}
