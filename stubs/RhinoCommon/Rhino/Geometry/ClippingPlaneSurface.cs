// Stand-in for the host's clipping plane: a plane surface with the viewports it clips.
using System;
using System.Collections.Generic;

namespace Rhino.Geometry
{
  [Serializable]
  public class ClippingPlaneSurface : PlaneSurface
  {
    List<Guid> m_viewports = new List<Guid>();

    public ClippingPlaneSurface(Plane plane) : base(plane, new Interval(-1, 1), new Interval(-1, 1)) { }
    /// <summary>A clipping plane on the plane surface's plane, over its domain.</summary>
    public ClippingPlaneSurface(PlaneSurface surface) : base(surface.Plane, surface.Domain(0), surface.Domain(1)) { }
    public ClippingPlaneSurface(Plane plane, Interval xExtents, Interval yExtents) : base(plane, xExtents, yExtents) { }

    public override DocObjects.ObjectType ObjectType => DocObjects.ObjectType.ClipPlane;
    public new Plane Plane { get { return base.Plane; } set { ApplyTransform(Geometry.Transform.PlaneToPlane(base.Plane, value)); } }
    public double PlaneDepth { get; set; }
    public DocObjects.SectionLabelStyle LabelStyle { get; set; } = DocObjects.SectionLabelStyle.None;
    public Guid DimensionStyleId { get; set; }
    public Interval GetExtents(int direction) { return Domain(direction); }
    public bool PlaneDepthEnabled { get; set; }
    public bool ParticipationListsEnabled { get; set; }
    public Guid[] ViewportIds() { return m_viewports.ToArray(); }
    public bool AddClipViewportId(Guid viewportId) { if (m_viewports.Contains(viewportId)) return false; m_viewports.Add(viewportId); return true; }
    public bool RemoveClipViewportId(Guid viewportId) { return m_viewports.Remove(viewportId); }
    internal override GeometryBase DuplicateShallowCopy() { var c = (ClippingPlaneSurface)base.DuplicateShallowCopy(); c.m_viewports = new List<Guid>(m_viewports); return c; }
  }
}
