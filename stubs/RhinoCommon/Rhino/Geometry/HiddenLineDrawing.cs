// Stand-in for the host's hidden-line drawing: a parallel projection of the curves, brep edges and mesh
// edges onto the view plane, in the view's coordinates (flattened onto its plane when asked). Nothing is hidden behind other objects; curves lying wholly on the cut side
// of a clipping plane (the side its normal points to) and curves seen end-on are left out.
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading;

namespace Rhino.Geometry
{
  public class HiddenLineDrawing
  {
    readonly List<HiddenLineDrawingSegment> m_segments = new List<HiddenLineDrawingSegment>();
    public IEnumerable<HiddenLineDrawingSegment> Segments => m_segments;

    readonly List<HiddenLineDrawingPoint> m_points = new List<HiddenLineDrawingPoint>();
    /// <summary>The drawn points: none, as points are not given to the drawing here.</summary>
    public IEnumerable<HiddenLineDrawingPoint> Points => m_points;
    /// <summary>The view the drawing was made for.</summary>
    public DocObjects.ViewportInfo Viewport { get; private set; }
    /// <summary>From world coordinates to the drawing's: the view's plane through its target to the world XY plane (depth along Z).</summary>
    public Transform WorldToHiddenLine { get; private set; } = Transform.Identity;
    public void Dispose() { }

    /// <summary>The box round the visible segments (and the hidden ones when asked), in drawing coordinates.</summary>
    public BoundingBox BoundingBox(bool includeHidden)
    {
      var box = Geometry.BoundingBox.Empty;
      foreach (var s in m_segments)
        if (s.SegmentVisibility == HiddenLineDrawingSegment.Visibility.Visible || (includeHidden && s.SegmentVisibility == HiddenLineDrawingSegment.Visibility.Hidden))
          box.Union(s.CurveGeometry.GetBoundingBox(true));
      return box;
    }

    /// <summary>Visible segments of one source curve are already whole here (nothing splits them): nothing to rejoin.</summary>
    public void RejoinCompatibleVisible() { }

    /// <summary>The drawing, with large edges included (every edge is drawn here).</summary>
    public static HiddenLineDrawing Compute(HiddenLineDrawingParameters parameters, bool includeLargeEdges, IProgress<double> progress, CancellationToken cancelToken, bool multipleThreads = true)
    {
      return Compute(parameters, multipleThreads, progress, cancelToken);
    }

    public static HiddenLineDrawing Compute(HiddenLineDrawingParameters parameters, bool multipleThreads)
    {
      return Compute(parameters, multipleThreads, null, CancellationToken.None);
    }

    /// <summary>Segments are in drawing coordinates (see WorldToHiddenLine); Flatten puts them on its XY plane.</summary>
    public static HiddenLineDrawing Compute(HiddenLineDrawingParameters parameters, bool multipleThreads, IProgress<double> progress, CancellationToken cancelToken)
    {
      var vp = parameters?.m_viewport;
      if (vp == null) return null;
      var viewPlane = new Plane(vp.TargetPoint, vp.CameraX, vp.CameraY);
      var toView = Transform.PlaneToPlane(viewPlane, Plane.WorldXY);
      var flat = toView * Transform.PlanarProjection(viewPlane);
      var xform = parameters.Flatten ? flat : toView;

      var rc = new HiddenLineDrawing { Viewport = new DocObjects.ViewportInfo(vp), WorldToHiddenLine = toView };
      foreach (var obj in parameters.m_objects)
      {
        if (cancelToken.IsCancellationRequested) return null;
        foreach (var pair in SourceCurves(obj.Geometry))
        {
          var curve = pair.Item1;
          if ((obj.m_clipping_planes ?? parameters.m_clipping_planes).Any(pl => IsCutAway(curve, pl))) continue;
          var projected = curve.DuplicateCurve();
          projected.Transform(xform);
          // Curves seen end-on project to a point and draw nothing.
          var seen = curve.DuplicateCurve();
          seen.Transform(flat);
          if (seen.GetLength() <= parameters.AbsoluteTolerance) continue;
          var parent = new HiddenLineDrawingObjectCurve(obj, pair.Item2, pair.Item3);
          rc.m_segments.Add(new HiddenLineDrawingSegment(rc.m_segments.Count, projected, parent, HiddenLineDrawingSegment.Visibility.Visible));
          parent.m_segments.Add(rc.m_segments[rc.m_segments.Count - 1]);
        }
      }
      return rc;
    }

    static bool IsCutAway(Curve curve, Plane plane)
    {
      var d = curve.Domain;
      return new[] { d.T0, d.Mid, d.T1 }.All(t => plane.DistanceTo(curve.PointAt(t)) > 0);
    }

    static IEnumerable<Tuple<Curve, SilhouetteType, ComponentIndex>> SourceCurves(GeometryBase geometry)
    {
      if (geometry is Curve curve) { yield return Tuple.Create(curve, SilhouetteType.None, ComponentIndex.Unset); yield break; }
      if (geometry is Extrusion extrusion) geometry = extrusion.ToBrep();
      if (geometry is Brep brep)
      {
        var naked = brep.DuplicateEdgeCurves(true);
        var edges = brep.DuplicateEdgeCurves();
        for (int i = 0; i < edges.Length; i++)
        {
          var edge = edges[i];
          bool isNaked = naked.Any(n => SameEnds(n, edge));
          yield return Tuple.Create(edge, isNaked ? SilhouetteType.Boundary : SilhouetteType.Crease, new ComponentIndex(ComponentIndexType.BrepEdge, i));
        }
        yield break;
      }
      if (geometry is Mesh mesh)
      {
        mesh.FaceNormals.ComputeFaceNormals();
        var edges = mesh.TopologyEdges;
        for (int i = 0; i < edges.Count; i++)
        {
          var faces = edges.GetConnectedFaces(i);
          SilhouetteType type;
          if (faces.Length == 1) type = SilhouetteType.Boundary;
          else if (faces.Length == 2 && Vector3d.VectorAngle(mesh.FaceNormals[faces[0]], mesh.FaceNormals[faces[1]]) > RhinoMath.ToRadians(1.0)) type = SilhouetteType.Crease;
          else continue;
          yield return Tuple.Create((Curve)new LineCurve(edges.EdgeLine(i)), type, new ComponentIndex(ComponentIndexType.MeshTopologyEdge, i));
        }
      }
    }

    static bool SameEnds(Curve a, Curve b)
    {
      const double tol = 1e-9;
      return (a.PointAtStart.EpsilonEquals(b.PointAtStart, tol) && a.PointAtEnd.EpsilonEquals(b.PointAtEnd, tol))
          || (a.PointAtStart.EpsilonEquals(b.PointAtEnd, tol) && a.PointAtEnd.EpsilonEquals(b.PointAtStart, tol));
    }
  }
}
