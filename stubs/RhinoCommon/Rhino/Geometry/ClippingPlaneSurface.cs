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
    Guid[] m_clip_objects = new Guid[0];
    int[] m_clip_layers = new int[0];
    bool m_clip_exclude = true;
    /// <summary>The objects and layers in the participation lists, and whether the lists exclude them (else only they are clipped).</summary>
    public void GetClipParticipation(out IEnumerable<Guid> objectIds, out IEnumerable<int> layerIndices, out bool isExclusionList)
    {
      objectIds = (Guid[])m_clip_objects.Clone(); layerIndices = (int[])m_clip_layers.Clone(); isExclusionList = m_clip_exclude;
    }
    /// <summary>Sets the participation lists (ParticipationListsEnabled turns them on or off).</summary>
    public void SetClipParticipation(IEnumerable<Guid> objectIds, IEnumerable<int> layerIndices, bool isExclusionList)
    {
      m_clip_objects = System.Linq.Enumerable.ToArray(objectIds ?? new Guid[0]);
      m_clip_layers = System.Linq.Enumerable.ToArray(layerIndices ?? new int[0]);
      m_clip_exclude = isExclusionList;
    }
    public Guid[] ViewportIds() { return m_viewports.ToArray(); }
    public bool AddClipViewportId(Guid viewportId) { if (m_viewports.Contains(viewportId)) return false; m_viewports.Add(viewportId); return true; }
    public bool RemoveClipViewportId(Guid viewportId) { return m_viewports.Remove(viewportId); }
    internal override GeometryBase DuplicateShallowCopy() { var c = (ClippingPlaneSurface)base.DuplicateShallowCopy(); c.m_viewports = new List<Guid>(m_viewports); return c; }
  }
}
