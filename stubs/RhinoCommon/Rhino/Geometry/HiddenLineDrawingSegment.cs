// Stand-in for the host's piece of a hidden-line drawing curve with its visibility.
namespace Rhino.Geometry
{
  public class HiddenLineDrawingSegment
  {
    public enum Visibility { Unset = 0, Visible = 1, Hidden = 2, Duplicate = 3, Projecting = 4, Clipped = 5 }

    internal HiddenLineDrawingSegment(int index, Curve curve, HiddenLineDrawingObjectCurve parent, Visibility visibility)
    {
      Index = index; CurveGeometry = curve; ParentCurve = parent; SegmentVisibility = visibility;
    }
    public int Index { get; }
    public Curve CurveGeometry { get; }
    public HiddenLineDrawingObjectCurve ParentCurve { get; }
    public Visibility SegmentVisibility { get; }
    public bool IsSceneSilhouette { get; internal set; }
  }
}
