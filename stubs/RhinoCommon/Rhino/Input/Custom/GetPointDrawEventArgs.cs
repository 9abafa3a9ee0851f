// Stand-in for the host's dynamic-draw event data of a point getter.
using Rhino.Geometry;

namespace Rhino.Input.Custom
{
  public class GetPointDrawEventArgs : Display.DrawEventArgs
  {
    internal GetPointDrawEventArgs(GetPoint source, Point3d current) : base(new Display.DisplayPipeline(), RhinoDoc.ActiveDoc) { Source = source; CurrentPoint = current; }
    public GetPoint Source { get; }
    public Point3d CurrentPoint { get; }
  }
}
