// Stand-in for the host's pick context: the view, the pick line and the pick transform.
using System;
using Rhino.Geometry;

namespace Rhino.Input.Custom
{
  public class PickContext : IDisposable
  {
    public PickContext() { }
    public Display.RhinoView View { get; set; }
    public PickStyle PickStyle { get; set; } = PickStyle.PointPick;
    public Line PickLine { get; set; }
    public bool PickGroupsEnabled { get; set; }
    public bool SubObjectSelectionEnabled { get; set; }
    Transform m_pick = Transform.Identity;
    public void SetPickTransform(Transform transform) { m_pick = transform; }
    public void UpdateClippingPlanes() { }
    /// <summary>Pick-clip space depth and distance of the point; true when it is inside the pick box.</summary>
    public bool PickFrustumTest(Point3d point, out double depth, out double distance)
    {
      var p = m_pick * point;
      depth = p.Z; distance = Math.Sqrt(p.X * p.X + p.Y * p.Y);
      return Math.Abs(p.X) <= 1 && Math.Abs(p.Y) <= 1 && Math.Abs(p.Z) <= 1;
    }
    public void Dispose() { }
  }
}
