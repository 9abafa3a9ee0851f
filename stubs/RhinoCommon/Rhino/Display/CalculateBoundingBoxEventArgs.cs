// Stand-in for the host's bounding-box event data of conduits.
namespace Rhino.Display
{
  public class CalculateBoundingBoxEventArgs : DrawEventArgs
  {
    internal CalculateBoundingBoxEventArgs(RhinoDoc doc) : base(new DisplayPipeline(), doc) { }
    Geometry.BoundingBox m_box = Geometry.BoundingBox.Empty;
    public Geometry.BoundingBox BoundingBox => m_box;
    public void IncludeBoundingBox(Geometry.BoundingBox box) { m_box.Union(box); }
  }
}
