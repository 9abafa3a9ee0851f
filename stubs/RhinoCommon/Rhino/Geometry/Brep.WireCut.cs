// Stand-in for the host's wire cut of a solid: the curve (as a polyline of samples) is swept along the
// direction into a prism, through the solid or to the depth, and the solid is split by it with the
// stand-in's solid Boolean engine: what is left is kept, what the prism takes is cut away.
using System;
using System.Collections.Generic;
using System.Linq;

namespace Rhino.Geometry
{
  public partial class Brep
  {
    /// <summary>
    /// Cuts the solid with closed curves swept along the direction, from each curve to the depth (both
    /// ways when asked), or through the solid when the depth is unset. One cut-away piece per curve,
    /// given when returnCutAway is set. False for open curves, a zero direction or an open brep.
    /// </summary>
    public bool WireCut(IEnumerable<Curve> curves, Vector3d direction, double depth, bool bothSides, double tolerance, bool returnCutAway, out Brep[] kept, out Brep[] cutAway)
    {
      kept = cutAway = null;
      var list = curves?.Where(c => c != null).ToList();
      if (list == null || list.Count == 0 || list.Any(c => !c.IsClosed) || !direction.Unitize() || !IsSolid) return false;
      double reach = WireCutReach(list, direction);
      var cutters = new List<Brep>();
      foreach (var curve in list)
      {
        double at = (curve.PointAtStart - Point3d.Origin) * direction;
        double from = RhinoMath.IsValidDouble(depth) ? (bothSides ? at - depth : at) : at - reach;
        double to = RhinoMath.IsValidDouble(depth) ? at + depth : at + reach;
        var prism = Prism(WireCutLoop(curve), direction, from, to);
        if (prism == null) return false;
        cutters.Add(prism);
      }
      return WireCutSplit(cutters, tolerance, returnCutAway, ref kept, ref cutAway);
    }

    /// <summary>
    /// Cuts the solid with an open curve swept along the direction: the side of the swept curve the
    /// hint points to (across the curve; the left side when the hint runs along it) is cut away, down
    /// to the depth below the height (measured against the direction; from the curve when the height
    /// is 0), or through the solid when the depth is unset. False for a closed curve, a zero direction
    /// or an open brep.
    /// </summary>
    public bool WireCut(Curve curve, Vector3d direction, Vector3d sideHint, double depth, double height, bool bothSides, bool flipSide, double tolerance, bool returnCutAway, ref Brep[] kept, ref Brep[] cutAway)
    {
      if (curve == null || curve.IsClosed || !direction.Unitize() || !IsSolid) return false;
      double reach = WireCutReach(new[] { curve }, direction);
      var path = WireCutLoop(curve);
      var along = path[path.Count - 1] - path[0];
      var side = Vector3d.CrossProduct(direction, along);
      if (!side.Unitize()) return false;
      var hint = sideHint - direction * (sideHint * direction);
      if (hint * side < -RhinoMath.SqrtEpsilon) side = -side;
      if (flipSide) side = -side;
      // the curve and its copy moved far to the side close the cutter's outline
      var loop = path.Concat(path.AsEnumerable().Reverse().Select(p => p + side * reach)).ToList();
      double at = (curve.PointAtStart - Point3d.Origin) * direction;
      double from = at - reach, to = at + reach;
      if (RhinoMath.IsValidDouble(depth))
      {
        to = height != 0 ? depth - height : at + depth;
        if (bothSides) from = at - (to - at);
      }
      var prism = Prism(loop, direction, from, to);
      if (prism == null) return false;
      return WireCutSplit(new List<Brep> { prism }, tolerance, returnCutAway, ref kept, ref cutAway);
    }

    double WireCutReach(IEnumerable<Curve> curves, Vector3d direction)
    {
      var box = GetBoundingBox(false);
      foreach (var c in curves) box.Union(c.GetBoundingBox(false));
      return 2 * box.Diagonal.Length + 1;
    }

    static List<Point3d> WireCutLoop(Curve curve)
    {
      if (curve.TryGetPolyline(out Polyline pl))
      {
        var pts = pl.ToList();
        if (curve.IsClosed) pts.RemoveAt(pts.Count - 1);
        return pts;
      }
      var t = curve.DivideByCount(64, !curve.IsClosed);
      return t.Select(curve.PointAt).ToList();
    }

    /// <summary>A closed brep: the outline moved along the direction to each of the two levels, with its sides.</summary>
    static Brep Prism(List<Point3d> outline, Vector3d direction, double from, double to)
    {
      if (outline.Count < 3 || to - from <= RhinoMath.SqrtEpsilon) return null;
      // the outline flattened across the direction, turning counterclockwise about it
      var q = outline.Select(p => p - direction * ((p - Point3d.Origin) * direction)).ToList();
      if (PolygonNormal(q) * direction < 0) q.Reverse();
      var low = q.Select(p => p + direction * from).ToList();
      var high = q.Select(p => p + direction * to).ToList();
      var brep = new Brep();
      brep.m_faces.Add(high);
      brep.m_faces.Add(low.AsEnumerable().Reverse().ToList());
      for (int i = 0; i < q.Count; i++)
      {
        int j = (i + 1) % q.Count;
        brep.m_faces.Add(new List<Point3d> { low[i], low[j], high[j], high[i] });
      }
      return brep;
    }

    bool WireCutSplit(List<Brep> cutters, double tolerance, bool returnCutAway, ref Brep[] kept, ref Brep[] cutAway)
    {
      var left = BrepBoolean.Difference(this, cutters, tolerance);
      kept = left.Results.Select(r => r.Brep).Where(b => b != null).ToArray();
      if (returnCutAway)
        cutAway = cutters.SelectMany(c => BrepBoolean.Intersection(this, new[] { c }, tolerance).Results.Select(r => r.Brep)).Where(b => b != null).ToArray();
      return kept.Length > 0 || (cutAway != null && cutAway.Length > 0);
    }
  }
}
