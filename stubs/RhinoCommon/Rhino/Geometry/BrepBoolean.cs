// Stand-in for the host's solid Booleans that report, for each result, the inputs it came from
// (union, difference, intersection of closed polygon breps, through the stand-in's BSP engine).
using System;
using System.Collections.Generic;
using System.Linq;

namespace Rhino.Geometry
{
  public static class BrepBoolean
  {
    static List<Brep> Checked(IEnumerable<Brep> breps, string name)
    {
      if (breps == null) throw new ArgumentNullException(name);
      var list = breps.ToList();
      if (list.Any(b => b == null)) throw new ArgumentException("The set holds a null brep.", name);
      return list;
    }

    static double Scale(IEnumerable<Brep> breps)
    {
      var bb = BoundingBox.Empty;
      foreach (var b in breps) bb.Union(b.GetBoundingBox(true));
      return bb.IsValid ? Math.Max(1.0, bb.Diagonal.Length) : 1.0;
    }

    static bool SameVolume(double a, double b, double tolerance, double scale) { return Math.Abs(a - b) <= tolerance * scale * scale; }

    /// <summary>One result per connected shell of the polygons.</summary>
    static IEnumerable<List<SolidBsp.Poly>> Shells(List<SolidBsp.Poly> polys, double tolerance)
    {
      return SolidBsp.Shells(polys, tolerance).Where(s => SolidBsp.Volume(s) > 0);
    }

    public static BrepBooleanResults Union(IEnumerable<Brep> breps, double tolerance) { return Union(breps, tolerance, true, true, false); }
    /// <summary>Merges the breps that overlap; separate ones come back Unchanged, and one lying inside another is named nowhere.</summary>
    public static BrepBooleanResults Union(IEnumerable<Brep> breps, double tolerance, bool manifoldOnly, bool keepInputsOnFailure, bool tryLooserTolerance)
    {
      var list = Checked(breps, nameof(breps));
      double scale = Scale(list);
      var inputs = list.Select((b, i) => SolidBsp.FromBrep(b, i)).ToList();
      var volumes = inputs.Select(SolidBsp.Volume).ToArray();
      var all = new List<SolidBsp.Poly>();
      foreach (var p in inputs) all = all.Count == 0 ? p : SolidBsp.Union(all, p);
      var results = new List<BrepBooleanResult>();
      foreach (var shell in Shells(all, tolerance))
      {
        var from = shell.Select(p => p.Source).Distinct().OrderBy(i => i).ToArray();
        bool unchanged = from.Length == 1 && SameVolume(SolidBsp.Volume(shell), ShellVolume(inputs[from[0]], shell, tolerance), tolerance, scale);
        results.Add(new BrepBooleanResult(SolidBsp.ToBrep(shell), unchanged ? BrepBooleanOutcome.Unchanged : BrepBooleanOutcome.Modified, from, new int[0]));
      }
      bool lost = Enumerable.Range(0, list.Count).Any(i => !results.Any(r => r.FirstSetIndices.Contains(i)));
      return new BrepBooleanResults(results.ToArray(), lost);
    }

    /// <summary>Volume of the input's shell that touches the given shell (an input may hold several shells).</summary>
    static double ShellVolume(List<SolidBsp.Poly> input, List<SolidBsp.Poly> shell, double tolerance)
    {
      var shells = SolidBsp.Shells(input, tolerance);
      if (shells.Count == 1) return SolidBsp.Volume(input);
      var c = new BoundingBox(shell.SelectMany(p => p.V)).Center;
      var best = shells.OrderBy(s => new BoundingBox(s.SelectMany(p => p.V)).Center.DistanceTo(c)).First();
      return SolidBsp.Volume(best);
    }

    public static BrepBooleanResults Difference(Brep brep, IEnumerable<Brep> secondSet, double tolerance)
    {
      if (brep == null) throw new ArgumentNullException(nameof(brep));
      return Difference(new[] { brep }, secondSet, tolerance, true, true, true);
    }
    /// <summary>Each first-set brep less every second-set brep: Unchanged when no cutter changed it, no result when consumed.</summary>
    public static BrepBooleanResults Difference(IEnumerable<Brep> firstSet, IEnumerable<Brep> secondSet, double tolerance, bool manifoldOnly, bool keepInputsOnFailure, bool tryLooserTolerance)
    {
      return PerInput(Checked(firstSet, nameof(firstSet)), Checked(secondSet, nameof(secondSet)), tolerance, false);
    }

    public static BrepBooleanResults Intersection(Brep brep, IEnumerable<Brep> secondSet, double tolerance)
    {
      if (brep == null) throw new ArgumentNullException(nameof(brep));
      return Intersection(new[] { brep }, secondSet, tolerance, true, true, true);
    }
    /// <summary>The part of each first-set brep inside the second set: Unchanged when wholly inside, no result when outside.</summary>
    public static BrepBooleanResults Intersection(IEnumerable<Brep> firstSet, IEnumerable<Brep> secondSet, double tolerance, bool manifoldOnly, bool keepInputsOnFailure, bool tryLooserTolerance)
    {
      return PerInput(Checked(firstSet, nameof(firstSet)), Checked(secondSet, nameof(secondSet)), tolerance, true);
    }

    static BrepBooleanResults PerInput(List<Brep> first, List<Brep> second, double tolerance, bool intersect)
    {
      double scale = Scale(first.Concat(second));
      var cutters = second.Select((b, j) => SolidBsp.FromBrep(b, -1 - j)).ToList();
      var results = new List<BrepBooleanResult>();
      bool lost = false;
      for (int i = 0; i < first.Count; i++)
      {
        var input = SolidBsp.FromBrep(first[i], i);
        double volume = SolidBsp.Volume(input);
        var credited = new List<int>();
        List<SolidBsp.Poly> acc;
        if (intersect)
        {
          acc = new List<SolidBsp.Poly>();
          for (int j = 0; j < cutters.Count; j++)
          {
            var part = SolidBsp.Intersection(input, cutters[j]);
            double v = SolidBsp.Volume(part);
            if (v <= tolerance * scale * scale) continue;
            if (!SameVolume(v, volume, tolerance, scale)) credited.Add(j);
            acc = acc.Count == 0 ? part : SolidBsp.Union(acc, part);
          }
        }
        else
        {
          acc = input;
          for (int j = 0; j < cutters.Count; j++)
          {
            var rest = SolidBsp.Difference(acc, cutters[j]);
            if (SameVolume(SolidBsp.Volume(rest), SolidBsp.Volume(acc), tolerance, scale)) continue;
            credited.Add(j);
            acc = rest;
          }
        }
        var shells = Shells(acc, tolerance).ToList();
        if (shells.Count == 0) { lost = true; continue; }
        bool unchanged = SameVolume(SolidBsp.Volume(acc), volume, tolerance, scale) && (intersect || credited.Count == 0);
        if (unchanged)
        {
          results.Add(new BrepBooleanResult(first[i].DuplicateBrep(), BrepBooleanOutcome.Unchanged, new[] { i }, new int[0]));
          continue;
        }
        foreach (var shell in shells)
          results.Add(new BrepBooleanResult(SolidBsp.ToBrep(shell), BrepBooleanOutcome.Modified, new[] { i }, credited.ToArray()));
      }
      return new BrepBooleanResults(results.ToArray(), lost);
    }
  }
}
