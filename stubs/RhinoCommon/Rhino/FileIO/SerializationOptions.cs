// Stand-in for the host's options of object serialization (passed in a streaming context).
namespace Rhino.FileIO
{
  public class SerializationOptions
  {
    public SerializationOptions() { }
    public int RhinoVersion { get; set; } = RhinoApp.ExeVersion;
    public bool WriteUserData { get; set; } = true;
    public bool WriteAnalysisMeshes { get; set; }
    public bool WriteRenderMeshes { get; set; }
  }
}
