// Stand-in for the host's hidden-line drawing settings: the view, clipping planes and the geometry to draw.
using System.Collections.Generic;

namespace Rhino.Geometry
{
  public class HiddenLineDrawingParameters
  {
    internal DocObjects.ViewportInfo m_viewport;
    internal readonly List<Plane> m_clipping_planes = new List<Plane>();
    internal readonly List<HiddenLineDrawingObject> m_objects = new List<HiddenLineDrawingObject>();

    public double AbsoluteTolerance { get; set; } = 0.001;
    public bool IncludeTangentEdges { get; set; }
    public bool IncludeTangentSeams { get; set; }
    public bool IncludeHiddenCurves { get; set; } = true;
    public bool Flatten { get; set; }

    public bool SetViewport(DocObjects.ViewportInfo viewport)
    {
      if (viewport == null || !viewport.IsValidCamera) return false;
      m_viewport = new DocObjects.ViewportInfo(viewport);
      return true;
    }
    public void AddClippingPlane(Plane plane) { m_clipping_planes.Add(plane); }
    /// <summary>Whether section cuts hide what lies behind them (sections are not made here).</summary>
    public bool OccludingSectionOption { get; set; }

    /// <summary>Adds the geometry, cut only by the given clipping planes (the ones it takes part in); occlusion is not modelled.</summary>
    public bool AddGeometryAndPlanes(GeometryBase geometry, Transform xform, object tag, bool occluding, IEnumerable<Plane> clippingPlanes)
    {
      if (!AddGeometry(geometry, xform, tag)) return false;
      if (clippingPlanes != null) m_objects[m_objects.Count - 1].m_clipping_planes = new List<Plane>(clippingPlanes);
      return true;
    }

    /// <summary>Adds the geometry; whether it hides what lies behind it is not modelled (nothing is hidden).</summary>
    public bool AddGeometry(GeometryBase geometry, Transform xform, object tag, bool occluding) { return AddGeometry(geometry, xform, tag); }

    public bool AddGeometry(GeometryBase geometry, object tag) { return AddGeometry(geometry, Transform.Identity, tag); }

    /// <summary>Curves, breps, extrusions and meshes are drawn; other geometry is refused.</summary>
    public bool AddGeometry(GeometryBase geometry, Transform xform, object tag)
    {
      if (!(geometry is Curve || geometry is Brep || geometry is Extrusion || geometry is Mesh)) return false;
      var copy = geometry.Duplicate();
      if (!xform.IsIdentity) copy.Transform(xform);
      m_objects.Add(new HiddenLineDrawingObject(copy, tag));
      return true;
    }
  }
}
