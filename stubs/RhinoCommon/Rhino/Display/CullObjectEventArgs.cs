// Stand-in for the host's culling event data.
namespace Rhino.Display
{
  public class CullObjectEventArgs : DrawEventArgs
  {
    internal CullObjectEventArgs(RhinoDoc doc, DocObjects.RhinoObject obj) : base(new DisplayPipeline(), doc) { RhinoObject = obj; }
    public DocObjects.RhinoObject RhinoObject { get; }
    public bool CullObject { get; set; }
  }
}
