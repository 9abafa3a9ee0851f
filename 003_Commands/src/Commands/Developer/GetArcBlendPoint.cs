using Rhino.Geometry;

namespace Commands.Commands.Developer
{
  /// <summary>Picks one of the arc blend's handles: its two ends and the ratio point between them.</summary>
  public class GetArcBlendPoint : Rhino.Input.Custom.GetPoint
  {
    readonly Rhino.Collections.Point3dList m_points;

    public GetArcBlendPoint(Rhino.Collections.Point3dList points) { m_points = points; }

    public Arc Arc0 { get; set; }
    public Arc Arc1 { get; set; }

    /// <summary>The index of the handle nearest the point.</summary>
    public int FindClosestPoint(Rhino.Display.RhinoViewport viewport, Point3d point)
    {
      return m_points.ClosestIndex(point);
    }
  }
}
