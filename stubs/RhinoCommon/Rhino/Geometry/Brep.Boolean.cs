// Stand-in for the host's older solid Boolean calls on breps, through the stand-in's BSP engine
// (see BrepBoolean): the results only, without the inputs they came from.
using System;
using System.Collections.Generic;
using System.Linq;

namespace Rhino.Geometry
{
  public partial class Brep
  {
    /// <summary>The merged breps, one per shell; null without input.</summary>
    public static Brep[] CreateBooleanUnion(IEnumerable<Brep> breps, double tolerance) { return CreateBooleanUnion(breps, tolerance, true); }
    public static Brep[] CreateBooleanUnion(IEnumerable<Brep> breps, double tolerance, bool manifoldOnly)
    {
      var r = BrepBoolean.Union(breps.Where(b => b != null), tolerance);
      return r.Results.Length == 0 ? null : r.Results.Select(x => x.Brep).ToArray();
    }

    /// <summary>The union's breps with, for each, the inputs it is made of; a null input is refused.</summary>
    public static Brep[] CreateBooleanUnionWithIndexMap(IEnumerable<Brep> breps, double tolerance, bool manifoldOnly, out int[][] indexMap)
    {
      indexMap = null;
      var r = BrepBoolean.Union(breps, tolerance, manifoldOnly, true, false);
      if (r.Results.Length == 0) return null;
      indexMap = r.Results.Select(x => x.FirstSetIndices).ToArray();
      return r.Results.Select(x => x.Brep).ToArray();
    }

    /// <summary>What is left of the first set; null when nothing changed (no cutter reached it) or nothing is left.</summary>
    public static Brep[] CreateBooleanDifference(IEnumerable<Brep> firstSet, IEnumerable<Brep> secondSet, double tolerance) { return CreateBooleanDifference(firstSet, secondSet, tolerance, true); }
    public static Brep[] CreateBooleanDifference(IEnumerable<Brep> firstSet, IEnumerable<Brep> secondSet, double tolerance, bool manifoldOnly)
    {
      var r = BrepBoolean.Difference(firstSet.Where(b => b != null), secondSet.Where(b => b != null), tolerance, manifoldOnly, true, true);
      if (!r.Results.Any(x => x.Outcome == BrepBooleanOutcome.Modified)) return null;
      return r.Results.Select(x => x.Brep).ToArray();
    }
    public static Brep[] CreateBooleanDifference(Brep firstBrep, Brep secondBrep, double tolerance) { return CreateBooleanDifference(new[] { firstBrep }, new[] { secondBrep }, tolerance); }

    /// <summary>The pieces of the brep outside and inside the cutter, one per shell; null when the cutter does not cut it.</summary>
    public static Brep[] CreateBooleanSplit(Brep brep, Brep cutter, double tolerance)
    {
      if (brep == null || cutter == null) return null;
      var a = SolidBsp.FromBrep(brep, 0); var b = SolidBsp.FromBrep(cutter, 1);
      var pieces = SolidBsp.Shells(SolidBsp.Difference(a, b), tolerance).Concat(SolidBsp.Shells(SolidBsp.Intersection(a, b), tolerance))
        .Where(s => SolidBsp.Volume(s) > 0).Select(SolidBsp.ToBrep).ToArray();
      return pieces.Length < 2 ? null : pieces;
    }

    /// <summary>Refreshes tolerances, boxes and flags after the topology changed: the polygon faces keep nothing to refresh.</summary>
    public void SetTolerancesBoxesAndFlags() { }
    public void SetTolerancesBoxesAndFlags(bool bLazy, bool bSetVertexTolerances, bool bSetEdgeTolerances, bool bSetTrimTolerances, bool bSetTrimIsoFlags, bool bSetTrimTypeFlags, bool bSetLoopTypeFlags, bool bSetTrimBoxes) { }
  }
}
