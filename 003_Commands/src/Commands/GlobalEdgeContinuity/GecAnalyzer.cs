using System;
using System.Collections.Generic;
using System.Linq;
using System.Runtime.CompilerServices;
using Rhino;
using Rhino.Geometry;

namespace Commands.Commands.GlobalEdgeContinuity
{
    /// <summary>
    /// The evaluation run behind “Continuity for Polysurface”, per the legacy
    /// macro: seam pass on each polysurface’s own faces, then cross-evaluation
    /// where every face is paired against all others.
    /// </summary>
    internal class GecAnalyzer
    {
        private readonly double _modelTolerance;
        private readonly EdgePairFinder _pairs;
        private readonly ContinuityEvaluator _evaluator;
        private readonly DotPositionIndex _dotIndex;

        // Faces are paired in both directions — (a, b) and (b, a) are different
        // evaluations because direction flips which curve is “primary” — so the
        // key orders them. Equality is by reference.
        private readonly Dictionary<(BrepFace A, BrepFace B), List<Point3d>> _byFacePair
            = new Dictionary<(BrepFace A, BrepFace B), List<Point3d>>(new FacePairComparer());

        private int _edgesDone, _edgesTotal;
        private Func<int, int, bool> _step;

        private EvaluationSettingsProfile CurrentProfile { get; }

        public GecAnalyzer(EvaluationSettingsProfile settings, double modelTolerance,
            IEnumerable<EdgeEvaluation> existing)
        {
            CurrentProfile = settings;
            _modelTolerance = modelTolerance;
            _pairs = new EdgePairFinder(settings);
            _evaluator = new ContinuityEvaluator(settings);
            _dotIndex = new DotPositionIndex(settings.DTol);

            foreach (var e in existing ?? Enumerable.Empty<EdgeEvaluation>()) Remember(e);
        }

        private void Remember(EdgeEvaluation evaluation)
        {
            _dotIndex.Add(evaluation.Position);

            // Only results with exactly two faces belong to a pair.
            if (evaluation.Faces.Count != 2)
                return;
            AddToPair(evaluation.Faces[0], evaluation.Faces[1], evaluation.Position);
            if (!ReferenceEquals(evaluation.Faces[0], evaluation.Faces[1]))
                AddToPair(evaluation.Faces[1], evaluation.Faces[0], evaluation.Position);
        }

        private void AddToPair(BrepFace a, BrepFace b, Point3d position)
        {
            if (!_byFacePair.TryGetValue((a, b), out var list))
                _byFacePair[(a, b)] = list = new List<Point3d>();
            list.Add(position);
        }

        private bool HasResultNear(BrepFace a, BrepFace b, Point3d point, double distance)
        {
            return _byFacePair.TryGetValue((a, b), out var list)
                && list.Any(p => p.DistanceTo(point) <= distance);
        }

        // ───────────────────────────────────────────────────────── analysis ──

        /// <param name="primary">Faces whose edges are swept outward.</param>
        /// <param name="neighbours">Faces every primary face is tested against — the goal
        /// objects and untouched parts of the input.</param>
        internal bool Analyze(IList<BrepFace> primary, IList<BrepFace> neighbours,
            List<EdgeEvaluation> results, Func<int, int, bool> step = null)
        {
            _step = step;
            _edgesDone = 0;
            _edgesTotal = primary
                .GroupBy(f => f.Brep)
                .Where(g => g.Count() > 1)
                .SelectMany(g => g)
                // Every edge is examined twice — once as a seam candidate, once
                // against the surfaces being tested.
                .Sum(f => f.AdjacentEdges().Length)
                + primary.Sum(f => f.AdjacentEdges().Length);

            // Seams on joined primary faces are a property of the faces, not of a
            // test pair — hoisted out of the per-face loop so they are evaluated once.
            if (!AnalyseJoinedEdges(primary, results))
                return false;

            // Test each primary face against every other *except itself* — as a
            // cutting surface an edge cannot meet its own face — plus the neighbours.
            // Faces with the shortest total edge length come first.
            var faces = primary
                .OrderBy(b => b.AdjacentEdges().Sum(ei => b.Brep.Edges[ei].GetLength()))
                .ToList();

            for (var fi = 0; fi < faces.Count; fi++)
            {
                var testSurface = faces[fi];
                var surfacesToTest = new List<BrepFace>();
                surfacesToTest.AddRange(faces.Where((_, idx) => idx != fi));
                surfacesToTest.AddRange(neighbours);
                if (!AnalyseSingleFace(testSurface, surfacesToTest, results))
                    return false;
            }

            return true;
        }

        private bool AnalyseSingleFace(BrepFace testSurface,
            IList<BrepFace> surfacesToTest, List<EdgeEvaluation> results)
        {
            var thisFace = testSurface;
            var tolerance = _modelTolerance;

            var allEdges = testSurface.AdjacentEdges()
                .Select(ei => testSurface.Brep.Edges[ei])
                .ToList();

            // ── Pass 1: seams on the surface itself ──
            var seamEdges = new List<BrepEdge>();
            var nonSeamEdges = new List<(Curve curve, bool untrimmed)>();

            foreach (var edge in allEdges)
            {
                var ti = edge.TrimIndices();
                if (ti.Length == 2
                    && edge.Brep.Trims[ti[0]].Face.FaceIndex == testSurface.FaceIndex
                    && edge.Brep.Trims[ti[1]].Face.FaceIndex == testSurface.FaceIndex)
                    seamEdges.Add(edge);
                else
                    nonSeamEdges.Add((edge.ToNurbsCurve(), EdgePairFinder.IsUntrimmedBoundary(edge, testSurface)));
            }

            foreach (var edge in seamEdges)
            {
                if (!KeepGoing()) return false;
                _edgesDone++;
                var curve = edge.ToNurbsCurve();
                if (_dotIndex.AnyWithin(curve.PointAtMid, CurrentProfile.DTol)) continue;
                if (curve.GetLength() < tolerance) continue;

                var ti = edge.TrimIndices();
                var trimP = edge.Brep.Trims[ti[0]];
                var trimM = edge.Brep.Trims[ti[1]];

                _evaluator.EvaluateSeam(thisFace, trimP, trimM, edge,
                    out var pts, out var disp, out var tanAng, out var cvtr, out var normAng, out var pseudo);

                var evalResult = EdgeEvaluation.Create(curve.PointAtMid, curve, curve,
                    thisFace, thisFace, pts, disp, tanAng, cvtr, normAng, pseudo);
                if (evalResult != null) Add(evalResult, results);
            }

            // ── Pass 2: sweep outward against other surfaces ──
            //
            // Phase 1 collects the parts of each edge that reach other surfaces.
            // Phase 2 evaluates them, skipping any whose face pair already has a
            // result nearby.
            var projectedEdges = new List<(Curve curve, Curve targetCurve, BrepFace targetFace, Point3d position)>();

            foreach (var (curve, untrimmed) in nonSeamEdges)
            {
                if (!KeepGoing()) return false;
                _edgesDone++;
                if (curve.GetLength() < CurrentProfile.DTol) continue;
                if (surfacesToTest.Count == 0) continue;
                if (_dotIndex.AnyWithin(curve.PointAtMid, CurrentProfile.DTol)) continue;

                foreach (var cover in _pairs.Cover(curve, untrimmed, surfacesToTest))
                {
                    var partCurve = curve.Trim(new Interval(cover.T0, cover.T1)) ?? curve;
                    var partMid = partCurve.PointAtMid;
                    if (_dotIndex.AnyWithin(partMid, CurrentProfile.DTol)) continue;

                    // Record the position now so later parts at the same place
                    // are not collected again.
                    _dotIndex.Add(partMid);
                    projectedEdges.Add((partCurve, cover.TargetCurve, cover.TargetFace, partMid));
                }
            }

            foreach (var (curve, targetCurve, targetFace, position) in projectedEdges)
            {
                if (!KeepGoing()) return false;

                // The reverse pairing already covered this — skip re-evaluation.
                if (HasResultNear(targetFace, thisFace, position, CurrentProfile.DMax))
                    continue;

                _evaluator.Evaluate(thisFace, targetFace, curve, targetCurve,
                    out var pts, out var xyz, out var tanAng, out var cvtr, out var normAng, out var pseudo);

                var evalResult = EdgeEvaluation.Create(position, curve, targetCurve,
                    targetFace, thisFace, pts, xyz, tanAng, cvtr, normAng, pseudo);
                if (evalResult != null) Add(evalResult, results);
            }

            return true;
        }

        private void Add(EdgeEvaluation evaluation, List<EdgeEvaluation> results)
        {
            Remember(evaluation);
            results.Add(evaluation);
        }

        private bool KeepGoing() => _step == null || _step(_edgesDone, _edgesTotal);

        // ──────────────────────────────────────────────────── joined seams ──

        private bool AnalyseJoinedEdges(IList<BrepFace> allFaces,
            List<EdgeEvaluation> results)
        {
            var breps = allFaces.GroupBy(f => f.Brep).Where(g => g.Count() > 1);

            foreach (var group in breps)
            {
                var facesInBrep = group.ToList();
                var brep = group.Key;
                var facesByIndex = facesInBrep.ToDictionary(f => f.FaceIndex);
                var seamLookup = new HashSet<int>(facesByIndex.Keys);
                var visited = new HashSet<int>();

                foreach (var face in facesInBrep)
                {
                    foreach (var ei in face.AdjacentEdges())
                    {
                        if (!KeepGoing()) return false;
                        _edgesDone++;
                        if (!visited.Add(ei)) continue;

                        var edge = brep.Edges[ei];
                        var edgeTrims = edge.TrimIndices();
                        if (edgeTrims.Length != 2) continue;

                        var tiP = brep.Trims[edgeTrims[0]];
                        var tiM = brep.Trims[edgeTrims[1]];
                        if (tiP.Face.FaceIndex == tiM.Face.FaceIndex) continue;
                        if (!seamLookup.Contains(tiP.Face.FaceIndex)) continue;
                        if (!seamLookup.Contains(tiM.Face.FaceIndex)) continue;

                        var leftFace = facesByIndex[tiP.Face.FaceIndex];
                        var rightFace = facesByIndex[tiM.Face.FaceIndex];

                        var curve = edge.ToNurbsCurve();
                        if (curve.GetLength() < _modelTolerance) continue;
                        // A location that has already been evaluated is not
                        // evaluated again, however many face pairings reach it.
                        var midpoint = curve.PointAtMid;
                        if (_dotIndex.AnyWithin(midpoint, CurrentProfile.DTol)) continue;

                        _evaluator.Evaluate(leftFace, rightFace, curve, curve,
                            out var pts, out var disp, out var tanAng, out var cvtr, out var normAng, out var pseudo);

                        var evalResult = EdgeEvaluation.Create(
                            midpoint, curve, curve,
                            leftFace, rightFace, pts, disp, tanAng, cvtr, normAng, pseudo);
                        if (evalResult != null) Add(evalResult, results);
                    }
                }
            }

            return true;
        }

        /// <summary>Value-equality comparer for face pairs (reference equality per element).</summary>
        private sealed class FacePairComparer : IEqualityComparer<(BrepFace A, BrepFace B)>
        {
            public bool Equals((BrepFace A, BrepFace B) x, (BrepFace A, BrepFace B) y)
                => ReferenceEquals(x.A, y.A) && ReferenceEquals(x.B, y.B);

            public int GetHashCode((BrepFace A, BrepFace B) pair)
                => RuntimeHelpers.GetHashCode(pair.A) * 31
                 + RuntimeHelpers.GetHashCode(pair.B);
        }

        /// <summary>
        /// Spatial hash over the 3D positions of every result so far.
        /// The dot filter then costs a hash lookup per query, and — the point
        /// of it — memory that grows with the number of positions rather than
        /// with positions squared.
        /// </summary>
        private sealed class DotPositionIndex
        {
            private readonly double _cellSize;
            private readonly Dictionary<(long, long, long), List<Point3d>> _cells
                = new Dictionary<(long, long, long), List<Point3d>>();

            public DotPositionIndex(double cellSize) => _cellSize = cellSize;

            private (long, long, long) CellOf(Point3d p) => (
                (long)Math.Floor(p.X / _cellSize),
                (long)Math.Floor(p.Y / _cellSize),
                (long)Math.Floor(p.Z / _cellSize));

            public void Add(Point3d p)
            {
                var key = CellOf(p);
                if (!_cells.TryGetValue(key, out var list))
                    _cells[key] = list = new List<Point3d>();
                list.Add(p);
            }

            public bool AnyWithin(Point3d p, double radius)
            {
                var (cx, cy, cz) = CellOf(p);
                // The radius does not exceed the cell size, so the twenty-seven
                // cells around the point cover it.
                for (long dx = -1; dx <= 1; dx++)
                for (long dy = -1; dy <= 1; dy++)
                for (long dz = -1; dz <= 1; dz++)
                {
                    if (!_cells.TryGetValue((cx + dx, cy + dy, cz + dz), out var list)) continue;
                    foreach (var q in list)
                        if (p.DistanceTo(q) < radius) return true;
                }
                return false;
            }
        }
    }
}
