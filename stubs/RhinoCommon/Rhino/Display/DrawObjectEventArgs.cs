// Stand-in for the host's per-object draw event data.
namespace Rhino.Display
{
  public class DrawObjectEventArgs : DrawEventArgs
  {
    internal DrawObjectEventArgs(RhinoDoc doc, DocObjects.RhinoObject obj) : base(new DisplayPipeline(), doc) { RhinoObject = obj; }
    public DocObjects.RhinoObject RhinoObject { get; }
    public bool DrawObject { get; set; } = true;
  }
}
