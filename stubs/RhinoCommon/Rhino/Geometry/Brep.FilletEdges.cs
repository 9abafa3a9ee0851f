// Stand-in for the host's edge fillets (Brep.CreateFilletEdges). An edge between two planar faces is
// handed to the fillet surface engine (Brep.CreateFilletSurface): the rolling-ball arc or the chamfer
// strip, with both faces trimmed back; the face at each end of the edge is cut to the profile, so a
// closed brep stays closed. Edges that meet at a vertex (corner blends), curved faces, variable radii,
// blends, and faces that run past the edge's ends fail (null).
using System;
using System.Collections.Generic;
using System.Linq;

namespace Rhino.Geometry
{
  public partial class Brep
  {
    public static Brep[] CreateFilletEdges(Brep brep, IEnumerable<int> edgeIndices, IEnumerable<double> startRadii, IEnumerable<double> endRadii, BlendType blendType, RailType railType, bool setbackFillets, double tolerance, double angleTolerance)
    {
      if (brep == null || edgeIndices == null || startRadii == null || endRadii == null || blendType == BlendType.Blend) return null;
      var indices = edgeIndices.ToList();
      var r0 = startRadii.ToList();
      var r1 = endRadii.ToList();
      if (indices.Count == 0 || r0.Count != indices.Count || r1.Count != indices.Count) return null;
      var edges = brep.Edges;
      if (indices.Any(i => i < 0 || i >= edges.Count)) return null;
      var lines = indices.Select(i => new Line(edges[i].PointAtStart, edges[i].PointAtEnd)).ToList();
      // fillets meeting at a vertex need a corner blend
      var ends = lines.SelectMany(l => new[] { l.From, l.To }).ToList();
      if (ends.Any(p => ends.Count(q => q.EpsilonEquals(p, 1e-9)) > 1)) return null;
      double tol = Math.Max(tolerance, RhinoMath.SqrtEpsilon);
      var result = new Brep(brep.m_faces);
      for (int k = 0; k < lines.Count; k++)
      {
        if (Math.Abs(r0[k] - r1[k]) > tol) return null;
        result = FilletEdge(result, lines[k], r0[k], blendType == BlendType.Chamfer, tol);
        if (result == null) return null;
      }
      // the trimmed faces' new corners meet the strip's to rounding
      result.JoinNakedEdges(1e-6);
      return new[] { result };
    }

    /// <summary>The brep with the edge along the line filleted (or chamfered); null when it cannot be.</summary>
    static Brep FilletEdge(Brep brep, Line line, double radius, bool chamfer, double tol)
    {
      var edge = brep.Edges.FirstOrDefault(e => (e.PointAtStart.EpsilonEquals(line.From, 1e-9) && e.PointAtEnd.EpsilonEquals(line.To, 1e-9)) || (e.PointAtStart.EpsilonEquals(line.To, 1e-9) && e.PointAtEnd.EpsilonEquals(line.From, 1e-9)));
      var faces = edge?.AdjacentFaces();
      if (faces == null || faces.Length != 2) return null;
      // a pick point inside each face, next to the middle of the edge
      var uv = new Point2d[2];
      for (int i = 0; i < 2; i++)
      {
        var face = brep.Faces[faces[i]];
        var n = PolygonNormal(brep.m_faces[faces[i]]);
        var along = RunsAlong(brep.m_faces[faces[i]], line.From, line.To) ? line.To - line.From : line.From - line.To;
        var inward = Vector3d.CrossProduct(n, along);
        if (!inward.Unitize()) return null;
        face.ClosestPoint(line.PointAt(0.5) + inward * Math.Min(radius, line.Length) * 1e-3, out double u, out double v);
        uv[i] = new Point2d(u, v);
      }
      var settings = chamfer ? FilletSurfaceSettings.CreateChamferSettings(radius, radius, tol, true, false) : FilletSurfaceSettings.CreateRationalArcSettings(radius, tol, true, false);
      if (!CreateFilletSurface(brep.Faces[faces[0]], uv[0], brep.Faces[faces[1]], uv[1], settings, out var results)) return null;
      var strip = results.Fillets[0].m_faces;
      var trimmed = new Brep(results.OutBreps0[0].m_faces);
      // the profile at each end of the strip (from the first face's side to the second's)
      var startProfile = strip.Select(q => q[0]).Concat(new[] { strip.Last()[1] }).ToList();
      var endProfile = strip.Select(q => q[3]).Concat(new[] { strip.Last()[2] }).ToList();
      var d = line.To - line.From;
      d.Unitize();
      if ((startProfile[0] - endProfile[0]) * d > 0) { var swap = startProfile; startProfile = endProfile; endProfile = swap; }
      // the fillet runs the edge's length, not past it
      if (Math.Abs((startProfile[0] - line.From) * d) > tol || Math.Abs((endProfile[0] - line.To) * d) > tol) return null;
      // the face at each end of the edge takes the profile in place of the edge's vertex
      foreach (var (vertex, profile) in new[] { (line.From, startProfile), (line.To, endProfile) })
      {
        var caps = Enumerable.Range(0, trimmed.m_faces.Count).Where(f => f != faces[0] && f != faces[1] && trimmed.m_faces[f].Any(q => q.EpsilonEquals(vertex, 1e-9))).ToList();
        if (caps.Count > 1) return null;
        if (caps.Count == 0) continue;
        var cap = trimmed.m_faces[caps[0]];
        if (!brep.Faces[caps[0]].TryGetPlane(out Plane plane, tol) || profile.Any(q => Math.Abs(plane.DistanceTo(q)) > tol)) return null;
        int at = cap.FindIndex(q => q.EpsilonEquals(vertex, 1e-9));
        var before = cap[(at + cap.Count - 1) % cap.Count];
        var ordered = new Line(before, vertex).DistanceTo(profile[0], true) <= tol ? profile : Enumerable.Reverse(profile).ToList();
        cap.RemoveAt(at);
        cap.InsertRange(at, ordered);
      }
      // the strip's first quad runs back along the line it shares with the first face, so the faces keep one orientation
      bool forward = RunsAlong(trimmed.m_faces[faces[0]], strip[0][0], strip[0][3]);
      foreach (var q in strip)
      {
        var quad = q.ToList();
        if (!forward) quad.Reverse();
        trimmed.m_faces.Add(quad);
      }
      return trimmed;
    }

    /// <summary>Whether the loop runs from a to b (as neighbouring corners, within the tolerance of a point).</summary>
    static bool RunsAlong(List<Point3d> loop, Point3d a, Point3d b)
    {
      for (int i = 0; i < loop.Count; i++)
        if (loop[i].DistanceTo(a) <= 1e-6 && loop[(i + 1) % loop.Count].DistanceTo(b) <= 1e-6) return true;
      return false;
    }
  }
}
