// Stand-in for the host's layout detail: a rectangle on the page showing a model viewport.
using System;
using System.Collections.Generic;

namespace Rhino.Geometry
{
  [Serializable]
  public class DetailView : GeometryBase
  {
    Point3d m_corner0, m_corner1;

    public DetailView() { }
    internal DetailView(Point3d corner0, Point3d corner1) { m_corner0 = corner0; m_corner1 = corner1; }

    public override DocObjects.ObjectType ObjectType => DocObjects.ObjectType.Detail;
    public bool IsParallelProjection { get; set; } = true;
    public bool IsPerspectiveProjection => !IsParallelProjection;
    public bool IsProjectionLocked { get; set; }
    /// <summary>Page length per model length.</summary>
    public double PageToModelRatio { get; private set; } = 1.0;
    public bool SetScale(double modelLength, UnitSystem modelUnits, double pageLength, UnitSystem pageUnits)
    {
      if (!(modelLength > 0) || !(pageLength > 0) || !IsParallelProjection) return false;
      // Only records the ratio here, while RhinoCommon also sets the detail viewport's projection
      // to that scale.
      PageToModelRatio = pageLength * RhinoMath.MetersPerUnit(pageUnits) / (modelLength * RhinoMath.MetersPerUnit(modelUnits));
      return true;
    }
    internal override IEnumerable<Point3d> DefiningPoints() { yield return m_corner0; yield return m_corner1; }
    internal override void ApplyTransform(Transform xform) { m_corner0 = xform * m_corner0; m_corner1 = xform * m_corner1; }
  }
}
