/*
 * Finds which parameter ranges of an edge curve are matched by edges of candidate faces, and which
 * face and face curve match each range. For each face that passes an inflated bounding-box test,
 * curve-curve overlap intersection with the face's adjacent edges is tried first, then a
 * sampled-distance fallback. Only when no face matches and the caller passes untrimmed is the edge
 * pulled onto the faces. The resulting intervals carry their source as a priority. They are
 * clipped to the domain, resolved so that lower priority values keep the ranges they claim, joined
 * where neighbours share face and curve, and dropped when shorter than DTol.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using Rhino;
using Rhino.Geometry;
using Rhino.Geometry.Intersect;

namespace Commands.Commands.GlobalEdgeContinuity;

internal record struct EvaluationPoint(
  Point3d Location,
  double Distance,
  double Angle,
  double RelativeDeviation,
  Vector3d Normal);

internal sealed class EdgePairFinder(EvaluationSettingsProfile settings)
{
  /// <summary>
  /// Number of segments curveToMatch is divided into for the fallback sampling.
  /// </summary>
  private const int PAIRING_SAMPLES = 12;

  private EvaluationSettingsProfile CurrentProfile { get; } = settings;

  internal List<CoverInterval> Cover(Curve edge, bool untrimmed, IList<BrepFace> candidates)
  {
    List<CoverInterval> raw = BuildCoverIntervals(edge, untrimmed, candidates);
    if (raw.Count == 0) return raw;
    double edgeLength = edge.GetLength();
    Interval dom = edge.Domain;
    // Converts DTol from length to parameter span using the edge's average length per parameter
    // unit. For DTol 0.01, length 10 and domain 0..1, parPad is 0.001. An edge no longer than DTol
    // gets the whole domain length as its pad.
    double parPad = edgeLength > CurrentProfile.DTol
      ? (CurrentProfile.DTol / edgeLength) * dom.Length
      : dom.Length;
    // DTol serves both as the minimum kept segment length and as the snapping distance to the
    // domain ends.
    return MergeCoverIntervals(raw, edge, dom, parPad, CurrentProfile.DTol, CurrentProfile.DTol);
  }

  internal double GetDistance(Point3d Point1, Point3d Point2)
  {
    return Vector3d.Subtract(new Vector3d(Point1), new Vector3d(Point2)).Length;
  }

  private void AnalyzeOverlaps(BrepFace testsrf, Curve curveToMatch, out double overlapStart, out double overlapEnd, out Curve? testCurve)
  {
    double maxDistance = CurrentProfile.DMax;
    overlapStart = RhinoMath.UnsetValue;
    overlapEnd = RhinoMath.UnsetValue;
    testCurve = null;

    // Candidate edges are ordered by their distance to curveToMatch's midpoint, so the nearest
    // edge that overlaps enough wins.
    var adjacentEdges = testsrf.AdjacentEdges()
      .Select(ei => testsrf.Brep.Edges[ei])
      .OrderBy(edge =>
      {
        edge.ClosestPoint(curveToMatch.PointAtMid, out double t);
        Point3d closestPoint = edge.PointAt(t);
        return GetDistance(curveToMatch.PointAtMid, closestPoint);
      })
      .ToList();

    foreach (BrepEdge edge in adjacentEdges)
    {
      // A is the face edge and B is curveToMatch, so the ranges reported through the outputs are
      // parameters on curveToMatch. DMax is the overlap tolerance.
      CurveIntersections ccx = Intersection.CurveCurve(edge, curveToMatch, CurrentProfile.DTol, maxDistance);
      var anyOverlap = false;
      var overlapLength = -1D;
      Interval overlapA = Interval.Unset;
      var overlapBStart = RhinoMath.UnsetValue;
      var overlapBEnd = RhinoMath.UnsetValue;
      double aMin = double.MaxValue;
      double aMax = double.MinValue;
      var overlapsB = new List<Interval>();

      for (var i = 0; i < ccx.Count; i++)
      {
        IntersectionEvent x = ccx[i];
        if (!x.IsOverlap)
        {
          continue;
        }

        Interval overlapAi = x.OverlapA;
        Interval overlapBi = x.OverlapB;
        // The longest overlap on the face edge supplies the B range used for open edges, while
        // aMin, aMax and overlapsB gather every overlap event for the closed case.
        if (overlapAi.Length > overlapLength)
        {
          overlapLength = overlapAi.Length;
          overlapA = overlapAi;
          overlapBStart = x.ParameterB;
          overlapBEnd = x.OverlapB.T1;
        }

        if (overlapAi.T0 < aMin)
        {
          aMin = overlapAi.T0;
        }

        if (overlapAi.T1 > aMax)
        {
          aMax = overlapAi.T1;
        }

        overlapsB.Add(overlapBi);

        anyOverlap = true;
      }

      if (!anyOverlap)
      {
        continue;
      }

      // Average length per parameter unit turns a parameter span into an approximate length for
      // the DTol test.
      double paramToLengthFactor = edge.GetLength() / edge.Domain.Length;
      double meas;
      if (edge.IsClosed)
      {
        // On a closed face edge every overlap event counts: the measure spans the lowest to the
        // highest parameter on the edge, and the B range is the union bounds.
        meas = aMax - aMin;
        Interval unionBBounds = CombinedOverlapOnB(overlapsB);
        overlapStart = unionBBounds.T0;
        overlapEnd = unionBBounds.T1;
      }
      else
      {
        meas = overlapA.Length;
        overlapStart = overlapBStart;
        overlapEnd = overlapBEnd;
      }

      if (meas * paramToLengthFactor < CurrentProfile.DTol)
      {
        // Rejected edges leave overlapStart and overlapEnd set from their own events, so callers
        // must test testCurve, not the range, to see whether a match was found.
        testCurve = null;
        continue;
      }

      testCurve = edge;
      break;
    }
  }

  /// <summary>Union of per-segment OverlapB on the target curve.</summary>
  internal static Interval CombinedOverlapOnB(IReadOnlyList<Interval> overlapsB)
  {
    // An empty list yields an interval from double.MaxValue to double.MinValue. AnalyzeOverlaps
    // only calls this after at least one overlap was seen.
    var tMin = double.MaxValue;
    var tMax = double.MinValue;
    foreach (Interval b in overlapsB)
    {
      if (b.Min < tMin)
      {
        tMin = b.Min;
      }

      if (b.Max > tMax)
      {
        tMax = b.Max;
      }
    }

    return new Interval(tMin, tMax);
  }

  /// <summary>
  /// Scores each adjacent edge by the longest run of consecutive curveToMatch samples lying within
  /// DMax of it. The edge with the lowest mean distance over its run wins, and its run's first and
  /// last sample parameters become the range.
  /// </summary>
  private void AnalyzeOverlapsSampleFallback(BrepFace testsrf, Curve curveToMatch, out double overlapStart, out double overlapEnd, out Curve? testCurve)
  {
    overlapStart = RhinoMath.UnsetValue;
    overlapEnd = RhinoMath.UnsetValue;
    testCurve = null;

    double dMax = CurrentProfile.DMax;
    double dTol = CurrentProfile.DTol;
    double[]? divs = curveToMatch.DivideByCount(PAIRING_SAMPLES, includeEnds: true);
    if (divs is null || divs.Length < 2)
    {
      return;
    }

    var edgeSamples = new Point3d[divs.Length];
    for (var i = 0; i < divs.Length; i++)
    {
      edgeSamples[i] = curveToMatch.PointAt(divs[i]);
    }

    Point3d midPt = curveToMatch.PointAtMid;
    List<BrepEdge> adj = [.. testsrf.AdjacentEdges().Select(ei => testsrf.Brep.Edges[ei])];
    (BrepEdge? Edge, double Score, double ClosestStart, double ClosestEnd) best = (null, double.MaxValue, RhinoMath.UnsetValue, RhinoMath.UnsetValue);

    foreach (BrepEdge edge in adj)
    {
      Curve? nc = edge.ToNurbsCurve();
      if (nc is null)
      {
        continue;
      }

      if (!nc.ClosestPoint(midPt, out double tm))
      {
        continue;
      }

      double dm = GetDistance(midPt, nc.PointAt(tm));
      // Edges whose closest point to the midpoint is farther than DMax are skipped before any
      // sampling.
      if (dm > dMax)
      {
        continue;
      }

      // A sample that fails the closest-point query or is farther than DMax ends the current run.
      // Only a strictly longer run replaces the best, so among equal runs the earliest is kept.
      var runStart = -1;
      var runLen = 0;
      var bestRunStart = -1;
      var bestRunLen = 0;
      var runSumDist = 0.0;
      var bestRunSumDist = 0.0;

      for (var i = 0; i < edgeSamples.Length; i++)
      {
        if (!nc.ClosestPoint(edgeSamples[i], out double u))
        {
          if (runLen > bestRunLen)
          {
            bestRunLen = runLen;
            bestRunStart = runStart;
            bestRunSumDist = runSumDist;
          }

          runStart = -1;
          runLen = 0;
          runSumDist = 0.0;
          continue;
        }

        Point3d onTarget = nc.PointAt(u);
        double d = GetDistance(edgeSamples[i], onTarget);
        if (d <= dMax)
        {
          if (runLen == 0) runStart = i;
          runLen++;
          runSumDist += d;
        }
        else
        {
          if (runLen > bestRunLen)
          {
            bestRunLen = runLen;
            bestRunStart = runStart;
            bestRunSumDist = runSumDist;
          }

          runStart = -1;
          runLen = 0;
          runSumDist = 0.0;
        }
      }

      // A run still open at the last sample is not closed inside the loop, so it is compared here.
      if (runLen > bestRunLen)
      {
        bestRunLen = runLen;
        bestRunStart = runStart;
        bestRunSumDist = runSumDist;
      }

      // A single sample spans no length, so at least two are needed to form a range.
      if (bestRunLen < 2)
      {
        continue;
      }

      int endIdx = bestRunStart + bestRunLen - 1;
      var subInterval = new Interval(divs[bestRunStart], divs[endIdx]);
      if (curveToMatch.GetLength(subInterval) < dTol)
      {
        continue;
      }

      // Example with DMax 1 and sample distances 0.5, 0.1, 0.1, 2, 0.1: the runs have lengths 3
      // and 1, the best run sums to 0.7, and its score is 0.7 / 3 ≈ 0.233.
      double score = bestRunSumDist / bestRunLen;
      // On equal scores the earlier edge in adjacency order is kept.
      if (score >= best.Score)
      {
        continue;
      }

      // The stored range is in parameters of curveToMatch, taken from the run's sample parameters.
      best = (edge, score, divs[bestRunStart], divs[endIdx]);
    }

    if (best.Edge is not null)
    {
      testCurve = best.Edge;
      overlapStart = best.ClosestStart;
      overlapEnd = best.ClosestEnd;
    }
  }

  /// <summary>
  /// True when a trim of <paramref name="edge"/> lying on <paramref name="face"/> runs along the face's untrimmed north, south, east or west boundary.
  /// </summary>
  internal static bool IsUntrimmedBoundary(BrepEdge edge, BrepFace face)
  {
    var trimIndices = edge.TrimIndices();
    foreach (int trimIndex in trimIndices)
    {
      BrepTrim trim = edge.Brep.Trims[trimIndex];
      if (trim.Face.FaceIndex != face.FaceIndex)
      {
        continue;
      }

      if (trim.IsoStatus is IsoStatus.North or IsoStatus.South or IsoStatus.East or IsoStatus.West)
      {
        return true;
      }
    }

    return false;
  }

  /// <summary>
  /// Each face gives at most one interval from overlap or fallback. Ranges are parameters on the
  /// edge, because the edge is passed as curveToMatch.
  /// </summary>
  private List<CoverInterval> BuildCoverIntervals(Curve edge, bool untrimmed, IList<BrepFace> surfacesToTest)
  {
    var results = new List<CoverInterval>();
    double edgeLength = edge.GetLength();

    BoundingBox edgeBBox = edge.GetBoundingBox(accurate: false);
    edgeBBox.Inflate(CurrentProfile.DMax);

    foreach (BrepFace face in surfacesToTest)
    {
      if (face is null)
      {
        continue;
      }

      // When the edge's box is invalid, no box prefilter is applied and every face is analysed.
      if (edgeBBox.IsValid)
      {
        BoundingBox testBBox = face.GetBoundingBox(accurate: false);
        BoundingBox commonBBox = BoundingBox.Intersection(edgeBBox, testBBox);
        if (!commonBBox.IsValid)
        {
          continue;
        }
      }

      AnalyzeOverlaps(face, edge, out double overlapStart, out double overlapEnd, out Curve? testCurve);
      var source = CoverInterval.SrcOverlap;

      if (testCurve is null)
      {
        AnalyzeOverlapsSampleFallback(face, edge, out overlapStart, out overlapEnd, out testCurve);
        source = CoverInterval.SrcFallback;
      }

      if (testCurve is null)
      {
        continue;
      }

      // On a closed edge, a range whose length falls below DTol, for example with start equal to
      // end, is widened to the whole domain.
      if (edge.IsClosed && edge.GetLength(new Interval(Math.Min(overlapStart, overlapEnd), Math.Max(overlapStart, overlapEnd))) < CurrentProfile.DTol)
      {
        Interval edgeDom = edge.Domain;
        overlapStart = edgeDom.Min;
        overlapEnd = edgeDom.Max;
      }
      else if (Math.Abs(edgeLength - testCurve.GetLength()) <= CurrentProfile.DTol && EdgesShareEndpoints(edge, testCurve, CurrentProfile.DTol))
      {
        Interval edgeDom = edge.Domain;
        overlapStart = edgeDom.Min;
        overlapEnd = edgeDom.Max;
      }

      results.Add(new CoverInterval(overlapStart, overlapEnd, face, testCurve, source));
    }

    // Pulling runs only when no face produced an interval at all, not for faces that merely
    // failed.
    if (results.Count == 0 && untrimmed)
    {
      TryPullEdgeToSurfaceAll(surfacesToTest, edge, results);
    }

    return results;
  }

  /// <summary>
  /// Accepts both same and reversed direction: start to start and end to end, or start to end and
  /// end to start.
  /// </summary>
  private static bool EdgesShareEndpoints(Curve edge, Curve tc, double tol)
  {
    Point3d a = edge.PointAtStart;
    Point3d b = edge.PointAtEnd;
    Point3d c = tc.PointAtStart;
    Point3d d = tc.PointAtEnd;
    return (a.DistanceTo(c) <= tol && b.DistanceTo(d) <= tol) || (a.DistanceTo(d) <= tol && b.DistanceTo(c) <= tol);
  }

  /// <summary>
  /// Pulls the edge onto each face and maps every pulled piece back to an edge parameter range
  /// through the closest points of its ends. It accepts a piece only when its range is at least
  /// DTol long and no point of the piece lies more than DMax from the matching part of the edge.
  /// </summary>
  private void TryPullEdgeToSurfaceAll(IList<BrepFace> candidates, Curve edge, List<CoverInterval> results)
  {
    double dTol = CurrentProfile.DTol;
    double edgeLength = edge.GetLength();
    if (edgeLength <= dTol)
    {
      return;
    }

    Interval edgeDom = edge.Domain;
    double parPad = edgeLength > dTol ? (dTol / edgeLength) * edgeDom.Length : edgeDom.Length;

    BoundingBox edgeBBox = edge.GetBoundingBox(accurate: false);
    edgeBBox.Inflate(CurrentProfile.DMax);

    foreach (BrepFace face in candidates)
    {
      if (face is null)
      {
        continue;
      }

      if (edgeBBox.IsValid)
      {
        BoundingBox testBBox = face.GetBoundingBox(accurate: false);
        if (!BoundingBox.Intersection(edgeBBox, testBBox).IsValid)
        {
          continue;
        }
      }

      Curve?[]? pulled = edge.PullToBrepFace(face, dTol);
      if (pulled is null)
      {
        continue;
      }

      var individualOverlaps = new List<(Curve c, double t0, double t1)>();
      foreach (Curve? c in pulled)
      {
        if (c is null || c.GetLength() < dTol)
        {
          continue;
        }

        if (!edge.ClosestPoint(c.PointAtStart, out double t0a) || !edge.ClosestPoint(c.PointAtEnd, out double t1a))
        {
          continue;
        }

        // Ordered because pulled pieces may run opposite to the edge.
        double t0 = Math.Min(t0a, t1a);
        double t1 = Math.Max(t0a, t1a);
        if (edge.GetLength(new Interval(t0, t1)) < dTol)
        {
          continue;
        }

        // Ensure meaningful geometric overlap before accepting.
        if (!Curve.GetDistancesBetweenCurves(edge.Trim(new Interval(t0, t1)) ?? edge, c, dTol,
              out double maxD, out _, out _, out _, out _, out _))
        {
          continue;
        }

        // maxD is the largest distance found between the edge's subrange and the piece. When Trim
        // returns null, the whole edge is compared instead.
        if (maxD > CurrentProfile.DMax)
        {
          continue;
        }

        individualOverlaps.Add((c, t0, t1));
      }

      if (individualOverlaps.Count == 0)
      {
        continue;
      }

      // Sorted pieces are grouped while each start lies within parPad of the group's furthest end.
      // With parPad 0.02, the ranges [0,0.3], [0.31,0.6] and [0.8,1] form two groups, because 0.31
      // ≤ 0.32 but 0.8 > 0.62.
      individualOverlaps.Sort((a, b) => a.t0.CompareTo(b.t0));
      List<List<(Curve c, double t0, double t1)>> clusters =
      [
        [individualOverlaps[0]]
      ];
      double currentMax = individualOverlaps[0].t1;

      for (var i = 1; i < individualOverlaps.Count; i++)
      {
        (Curve c, double t0, double t1) next = individualOverlaps[i];
        if (next.t0 <= currentMax + parPad)
        {
          clusters[^1].Add(next);
          currentMax = Math.Max(currentMax, next.t1);
        }
        else
        {
          clusters.Add([next]);
          currentMax = next.t1;
        }
      }

      foreach (List<(Curve c, double t0, double t1)> cluster in clusters)
      {
        double minT = cluster.Min(p => p.t0);
        double maxT = cluster.Max(p => p.t1);

        // Ends within DTol of the domain ends are snapped onto them.
        if (edge.GetLength(new Interval(edgeDom.Min, minT)) <= dTol)
        {
          minT = edgeDom.Min;
        }

        if (edge.GetLength(new Interval(maxT, edgeDom.Max)) <= dTol)
        {
          maxT = edgeDom.Max;
        }

        Curve? bestC;
        if (cluster.Count == 1)
        {
          bestC = cluster[0].c;
        }
        else
        {
          // Several pieces become one curve only if joining yields exactly one. Otherwise the
          // longest piece stands for the group.
          Curve[]? joined = Curve.JoinCurves(
            cluster.Select(p => p.c).ToArray(),
            Math.Max(dTol, CurrentProfile.DMax));
          bestC = (joined is not null && joined.Length == 1) ? joined[0] : cluster.OrderByDescending(p => p.c.GetLength()).First().c;
        }

        results.Add(new CoverInterval(minT, maxT, face, bestC, CoverInterval.SrcPull));
      }
    }
  }

  /// <summary>
  /// Clips to the domain, resolves overlaps by priority, joins neighbours and drops short pieces.
  /// Resolving overlaps leaves the claimed pieces non-overlapping except at shared endpoints.
  /// </summary>
  private static List<CoverInterval> MergeCoverIntervals(
    List<CoverInterval> raw,
    Curve edge,
    Interval dom,
    double parPad,
    double minSeg,
    double tol)
  {
    var clipped = new List<CoverInterval>();
    foreach (CoverInterval iv in raw)
    {
      var t0 = Math.Max(iv.T0, dom.Min);
      var t1 = Math.Min(iv.T1, dom.Max);
      // Ends whose remaining length to a domain end is within tol snap to that end. Intervals that
      // are empty or reversed after clipping are dropped.
      if (edge.GetLength(new Interval(dom.Min, t0)) <= tol) t0 = dom.Min;
      if (edge.GetLength(new Interval(t1, dom.Max)) <= tol) t1 = dom.Max;
      if (t1 - t0 <= 0)
      {
        continue;
      }

      clipped.Add(new CoverInterval(t0, t1, iv.TargetFace, iv.TargetCurve, iv.Priority));
    }

    if (clipped.Count == 0)
    {
      return clipped;
    }

    // Lower Priority values go first, so overlap beats fallback and fallback beats pull. Within a
    // source, the longer parameter span goes first, then the earlier start.
    List<CoverInterval> sorted = clipped
      .OrderBy(iv => iv.Priority)
      .ThenByDescending(iv => iv.Length)
      .ThenBy(iv => iv.T0)
      .ToList();

    // Greedy priority-ordered merge: walk in priority order and only let an
    // interval contribute to portions of the edge that higher-priority intervals
    // have not already claimed.
    var claimed = new List<CoverInterval>();
    foreach (CoverInterval iv in sorted)
    {
      // ToList materializes the pieces before they are added, because SubtractClaimed enumerates
      // claimed lazily and adding to claimed during that enumeration would throw.
      claimed.AddRange(SubtractClaimed(iv, claimed).ToList());
    }

    claimed.Sort((x, y) => x.T0.CompareTo(y.T0));

    var final = new List<CoverInterval>();
    foreach (CoverInterval iv in claimed)
    {
      if (final.Count > 0)
      {
        CoverInterval prev = final[^1];
        // Only pieces with the same face and curve instances are joined, when the gap between them
        // is at most parPad. The joined piece keeps the lower priority value.
        if (ReferenceEquals(prev.TargetFace, iv.TargetFace)
          && ReferenceEquals(prev.TargetCurve, iv.TargetCurve)
          && iv.T0 <= prev.T1 + parPad)
        {
          final[^1] = new CoverInterval(prev.T0, Math.Max(prev.T1, iv.T1), prev.TargetFace, prev.TargetCurve, Math.Min(prev.Priority, iv.Priority));
          continue;
        }
      }

      final.Add(iv);
    }

    // The length filter uses geometric length, unlike the parameter-span sort above.
    return [.. final.Where(iv => edge.GetLength(new Interval(iv.T0, iv.T1)) >= minSeg)];
  }

  /// <summary>
  /// Yields the parts of iv not covered by claimed intervals. For iv [0,10] with claimed [2,4],
  /// [3,6] and [8,12], the cursor moves 0→4→6→12 and the method yields [0,2] and [6,8].
  /// </summary>
  private static IEnumerable<CoverInterval> SubtractClaimed(CoverInterval iv, List<CoverInterval> claimed)
  {
    var cursor = iv.T0;
    // Only claimed intervals that overlap iv are walked, in start order, so gaps are found left to
    // right.
    foreach (CoverInterval c in claimed.Where(c => c.T1 > iv.T0 && c.T0 < iv.T1).OrderBy(c => c.T0))
    {
      if (c.T0 > cursor)
      {
        yield return new CoverInterval(cursor, c.T0, iv.TargetFace, iv.TargetCurve, iv.Priority);
      }

      if (c.T1 > cursor)
      {
        cursor = c.T1;
      }

      if (cursor >= iv.T1)
      {
        break;
      }
    }

    if (cursor < iv.T1)
    {
      yield return new CoverInterval(cursor, iv.T1, iv.TargetFace, iv.TargetCurve, iv.Priority);
    }
  }

  /// <summary>
  /// A parameter range on the edge, paired with the face and face curve that match it, and its
  /// source as a priority.
  /// </summary>
  internal readonly struct CoverInterval
  {
    /// <summary>
    /// Source tags, also used as merge priority: a smaller value wins contested ranges.
    /// </summary>
    public const int SrcOverlap = 0;
    public const int SrcFallback = 1;
    public const int SrcPull = 2;

    public readonly double T0;
    public readonly double T1;
    public readonly BrepFace TargetFace;
    public readonly Curve TargetCurve;
    public readonly int Priority;

    public CoverInterval(double t0, double t1, BrepFace face, Curve curve, int priority)
    {
      // The constructor reorders its arguments, so T0 ≤ T1 holds for every instance.
      T0 = Math.Min(t0, t1);
      T1 = Math.Max(t0, t1);
      TargetFace = face;
      TargetCurve = curve;
      Priority = priority;
    }

    /// <summary>
    /// Span in parameter units, not geometric length.
    /// </summary>
    public double Length => T1 - T0;
  }
}
