// Stand-in for the host's hidden-line drawing: a parallel projection of the curves, brep edges and mesh
// edges onto the view plane. Nothing is hidden behind other objects; curves lying wholly on the cut side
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

    public static HiddenLineDrawing Compute(HiddenLineDrawingParameters parameters, bool multipleThreads, IProgress<double> progress, CancellationToken cancelToken)
    {
      var vp = parameters?.m_viewport;
      if (vp == null) return null;
      var viewPlane = new Plane(vp.TargetPoint, vp.CameraX, vp.CameraY);
      var xform = Transform.PlanarProjection(viewPlane);
      if (parameters.Flatten) xform = Transform.PlaneToPlane(viewPlane, Plane.WorldXY) * xform;

      var rc = new HiddenLineDrawing();
      foreach (var obj in parameters.m_objects)
      {
        if (cancelToken.IsCancellationRequested) return null;
        foreach (var pair in SourceCurves(obj.Geometry))
        {
          var curve = pair.Item1;
          if (parameters.m_clipping_planes.Any(pl => IsCutAway(curve, pl))) continue;
          var projected = curve.DuplicateCurve();
          projected.Transform(xform);
          // Curves seen end-on project to a point and draw nothing.
          if (projected.GetLength() <= parameters.AbsoluteTolerance) continue;
          var parent = new HiddenLineDrawingObjectCurve(obj, pair.Item2);
          rc.m_segments.Add(new HiddenLineDrawingSegment(rc.m_segments.Count, projected, parent, HiddenLineDrawingSegment.Visibility.Visible));
        }
      }
      return rc;
    }

    static bool IsCutAway(Curve curve, Plane plane)
    {
      var d = curve.Domain;
      return new[] { d.T0, d.Mid, d.T1 }.All(t => plane.DistanceTo(curve.PointAt(t)) > 0);
    }

    static IEnumerable<Tuple<Curve, SilhouetteType>> SourceCurves(GeometryBase geometry)
    {
      if (geometry is Curve curve) { yield return Tuple.Create(curve, SilhouetteType.None); yield break; }
      if (geometry is Extrusion extrusion) geometry = extrusion.ToBrep();
      if (geometry is Brep brep)
      {
        var naked = brep.DuplicateEdgeCurves(true);
        foreach (var edge in brep.DuplicateEdgeCurves())
        {
          bool isNaked = naked.Any(n => SameEnds(n, edge));
          yield return Tuple.Create(edge, isNaked ? SilhouetteType.Boundary : SilhouetteType.Crease);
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
          yield return Tuple.Create((Curve)new LineCurve(edges.EdgeLine(i)), type);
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
