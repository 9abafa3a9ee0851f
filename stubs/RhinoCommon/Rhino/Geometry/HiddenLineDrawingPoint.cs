// Stand-in for the host's point of a hidden-line drawing with its visibility (points are not drawn here: none are made).
namespace Rhino.Geometry
{
  public class HiddenLineDrawingPoint
  {
    public enum Visibility { Unset = 0, Visible = 1, Hidden = 2, Duplicate = 3, Clipped = 4 }
    internal HiddenLineDrawingPoint(Point3d location, HiddenLineDrawingObject source, Visibility visibility) { Location = location; SourceObject = source; PointVisibility = visibility; }
    public Point3d Location { get; }
    public HiddenLineDrawingObject SourceObject { get; }
    public Visibility PointVisibility { get; }
  }
}
