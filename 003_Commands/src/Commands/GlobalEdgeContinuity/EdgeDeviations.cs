namespace Commands.Commands.GlobalEdgeContinuity
{
    using Rhino;
    using Rhino.DocObjects;
    using Rhino.FileIO;
    using Rhino.Geometry;
    using Rhino.Geometry.Intersect;
    using Rhino.Input;
    using Rhino.Input.Custom;
    using Rhino.UI;
    //
    using System;
    using System.Collections.Generic;
    using System.Linq;

    internal class EdgeDeviations
    {
        DotPositionIndex _dotIndex;

        private const int PAIRING_SAMPLES = 12;

        /// <summary>
        ///     A run of the target curve covered by a matched surface edge.
        ///     Priority is 0 for a true overlap pairing, 1 for a sampling fallback,
        ///     and 2 for an untrimmed boundary produced by pulling the edge onto a surface.
        /// </summary>
        private readonly struct CoverInterval
        {
            /// <summary>
            /// The numeric value is used as a sort key in MergeCoverIntervals. Lower values claim
            /// contested edge parameters first.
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
                // The ends are stored in order, so T0 <= T1 and Length >= 0 however the caller
                // passed them.
                T0 = Math.Min(t0, t1);
                T1 = Math.Max(t0, t1);
                TargetFace = face;
                TargetCurve = curve;
                Priority = priority;
            }

            public double Length => T1 - T0;
        }

        public EdgeDeviations(GlobalEdgeContinuityViewModel model, EvaluationSettingsProfile currentProfile)
        {
            Model = model;

            CurrentProfile = currentProfile;
        }

        #region Properties

        public GlobalEdgeContinuityViewModel Model { get; }
        EvaluationSettingsProfile CurrentProfile { get; }
        #endregion

        public void GetEdgeDeviations(RhinoDoc mydoc, List<Guid> tempGuids, out List<Guid> guids, out List<Guid> autoAddedGuids)
        {
            autoAddedGuids = new List<Guid>();
            var doc = mydoc;
            // An empty list prompts the user to pick objects. A cancelled prompt returns an empty
            // list, so the method then shows a progress meter over zero faces and finds nothing.
            var TempGuids = tempGuids.Count == 0 ? GetGuids() : tempGuids;
            var faces = new List<BrepFace>();

            GetFaces(doc, TempGuids, out faces);

            guids = TempGuids;

            // Wrap the already-collected evaluation dots into a spatial
            // index so the loops below can do constant-time
            // dot-coincidence checks instead of full scans on every
            // candidate.
            _dotIndex = new DotPositionIndex(CurrentProfile.DTol);
            foreach (var existing in Model.EvaluationDots)
                _dotIndex.Add(existing.Position);

            var i = 0;

            if (tempGuids.Count != 1)
                StatusBar.ShowProgressMeter(0, faces.Count * 2, "Edge Pairs Evaluated: ", true, true);

            if (faces.Count == 1)
            {
                // A single selected face is compared against every visible brep and extrusion in
                // the document. Their ids are returned so the caller knows which objects were
                // added automatically.
                GetSurroundingFaces(guids[0], doc, out var surroundingSurfaces, out var autoAddedIds);

                autoAddedGuids = autoAddedIds;

                var currentFace = faces[0];

                // The returned index is discarded, and false is passed so the loops call Wait and
                // update the progress meter.
                AnalyseSingleFace(doc, currentFace, surroundingSurfaces, i, out _, false);
            }
            else
            {
                // Interior edges between faces of one brep are evaluated first, so their dots
                // occupy the index. The per-face pass below then skips those edges by midpoint.
                if (!AnalyseJoinedEdges(doc, faces, ref i))
                {
                    StatusBar.HideProgressMeter();

                    return;
                }

                // Faces with the shortest total edge length go first. Because of the midpoint
                // check, the face that runs first on a shared edge is the one whose edge becomes
                // the dot.
                var surfacesOrdered = faces
                    .OrderBy(b => b.AdjacentEdges().Sum(ei => b.Brep.Edges[ei].GetLength()))
                    .ToList();

                for (var fi = 0; fi < surfacesOrdered.Count; fi++)
                {
                    var TestSurface = surfacesOrdered[fi];

                    // Every other queued face is a candidate neighbour. Each face pair can
                    // therefore come up twice, once from each side; the face-pair check in
                    // AnalyseSingleFace stops the second dot.
                    var remainingSurfaces = surfacesOrdered.Where((_, idx) => idx != fi).ToList();

                    if (!AnalyseSingleFace(doc, TestSurface, remainingSurfaces, i, out i)) break;
                }
            }

            StatusBar.HideProgressMeter();
        }

        internal void GetFaces(RhinoDoc mydoc, List<Guid> guids, out List<BrepFace> faces)
        {
            var doc = mydoc;

            faces = new List<BrepFace>();

            for (var i = 0; i < guids.Count; i++)
            {
                var rhinoObject = doc.Objects.FindId(guids[i]);

                if (rhinoObject == null) continue;

                // A SubD is turned into a packed brep. This is a new object each time, so
                // BrepToGuid gains a fresh key on every call.
                var brep = rhinoObject.Geometry is SubD d ? d.ToBrep(SubDToBrepOptions.DefaultPacked) : Brep.TryConvertBrep(rhinoObject.Geometry);

                if (brep == null) continue;

                Model.BrepToGuid[brep] = guids[i];

                foreach (var face in brep.Faces)
                    faces.Add(face);
            }
        }

        internal List<Guid> GetGuids()
        {
            Model.ShowPanelWithoutData = true;

            var outputGuids = new List<Guid>();

            var go = new GetObject();

            go.GeometryFilter = ObjectType.Brep;
            go.SetCommandPrompt(Localization.LocalizeString("Select surfaces or polysurfaces to evaluate, or press Enter to continue", 2624));
            go.AcceptNothing(true);

            GetResult res;
            do
            {
                // GetMultiple(1, 0) asks for one or more objects with no upper limit. The loop
                // repeats on any other result, such as option input, until objects, Enter or
                // Cancel arrive.
                res = go.GetMultiple(1, 0);

                // Enter with nothing selected falls through to go.Objects(), which then has no
                // objects, so an empty list is returned.
                if (res == GetResult.Nothing) break;

                if (res == GetResult.Cancel)
                {
                    Model.ShowPanelWithoutData = false;

                    return outputGuids;
                }
            } while (res != GetResult.Object);

            var objFaces = go.Objects();

            outputGuids.AddRange(objFaces.Select(obj => obj.ObjectId));

            return outputGuids;
        }

        internal void GetSurroundingFaces(Guid startsurface, RhinoDoc doc, out List<BrepFace> brepFaces, out List<Guid> autoAddedIds)
        {
            brepFaces = new List<BrepFace>();

            // get all surfaces & polysurfaces in the doc and add their BrepFaces to brepFaces
            var its = new ObjectEnumeratorSettings
            {
                IncludeLights = false,
                IncludeGrips = false,
                NormalObjects = true,
                LockedObjects = true,
                HiddenObjects = false,
                ReferenceObjects = false,
                ObjectTypeFilter = ObjectType.Brep | ObjectType.Extrusion
            };

            var objlist = doc.Objects.GetObjectList(its);

            autoAddedIds = new List<Guid>();

            foreach (var rhObj in objlist)
            {
                // Only the starting object is excluded by id. Locked objects are included, while
                // hidden and reference objects are not.
                if (rhObj.Id == startsurface) continue;

                autoAddedIds.Add(rhObj.Id);

                Brep brep;

                if (rhObj.Geometry is SubD d)
                {
                    var opts = SubDToBrepOptions.DefaultPacked;

                    brep = d.ToBrep(opts);
                }
                else
                {
                    brep = Brep.TryConvertBrep(rhObj.Geometry);
                }

                if (brep == null) continue;

                Model.BrepToGuid[brep] = rhObj.Id;

                foreach (var face in brep.Faces)
                {
                    brepFaces.Add(face);
                }
            }
        }

        internal double GetDistance(Point3d Point1, Point3d Point2)
        {
            var vecA = new Vector3d(Point1);
            var vecB = new Vector3d(Point2);
            var tempVec = Vector3d.Subtract(vecA, vecB);

            return tempVec.Length;
        }

        internal bool AnalyseSingleFace(RhinoDoc mydoc, BrepFace testSurface, IList<BrepFace> surfacesToTest, int index, out int i, bool fromGripDrag = false)
        {
            // Lazy-init the dot-position index in case this is called from a
            // path that didn't go through GetEdgeDeviations first. Otherwise
            // re-uses the existing index built at the top of GetEdgeDeviations.
            if (_dotIndex == null)
            {
                _dotIndex = new DotPositionIndex(CurrentProfile.DTol);
                foreach (var existing in Model.EvaluationDots)
                    _dotIndex.Add(existing.Position);
            }

            var doc = mydoc;
            var TestSurface = testSurface;
            var modelTol = doc.ModelAbsoluteTolerance;

            var i1 = index;

            // Gather this surface's adjacent edges once — every loop below
            // needs the same set.
            var adjacentEdges = testSurface.AdjacentEdges().Select(ei => testSurface.Brep.Edges[ei]).ToList();

            var manifoldEdges   = new List<BrepEdge>();
            var untrimmedCurves = new List<(Curve curve, bool untrimmed)>();

            foreach (var edge in adjacentEdges)
            {
                var ti = edge.TrimIndices();

                // An edge whose two trims both lie on this face is a closed surface's seam,
                // handled by DeviationsSeam. Every other edge goes to the neighbour matching in
                // phase 2.
                if (ti.Length == 2 && edge.Brep.Trims[ti[0]].Face.FaceIndex == testSurface.FaceIndex
                           && edge.Brep.Trims[ti[1]].Face.FaceIndex == testSurface.FaceIndex)
                    manifoldEdges.Add(edge);
                else
                    untrimmedCurves.Add((edge.ToNurbsCurve(), IsUntrimmedBoundary(edge, testSurface)));
            }

            // Phase 1: seam edges (both trims lie on this surface).

            var Continue = true;
            // One handler is used for all three loops. It must be removed on every return,
            // including the cancel paths, or later runs would keep flagging this closure.
            EventHandler eh = (_, _) => Continue = false;
            RhinoApp.EscapeKeyPressed += eh;

            foreach (var edge in manifoldEdges)
            {
                if (!fromGripDrag) RhinoApp.Wait();

                if (!Continue)
                {
                    RhinoApp.EscapeKeyPressed -= eh;

                    i = i1;

                    return false;
                }

                var curve = edge.ToNurbsCurve();
                // Spatial-index lookup instead of a scan over every existing dot.
                if (_dotIndex.AnyWithin(curve.PointAtMid, CurrentProfile.DTol)) continue;
                if (curve.GetLength() < modelTol) continue;

                var dot = new EvalDot(Model, curve.PointAtMid, i1) { Position = curve.PointAtMid };

                var edgeTrim = edge.TrimIndices();
                var trim0 = edge.Brep.Trims[edgeTrim[0]];
                var trim1 = edge.Brep.Trims[edgeTrim[1]];
                DeviationsSeam(TestSurface,
                               trim0, trim1,
                               edge, out var seamPts, out var seamDist, out var seamAngles, out var seamRels, out var seamNormals, out var seamKink);
                // A seam has one curve on both sides, so the same curve and face are added twice.
                // This keeps the two-entry layout that dots from other paths use.
                dot.Edges.Add(curve);
                dot.Edges.Add(curve);
                dot.Dists      = seamDist;
                dot.Angles     = seamAngles;
                dot.Rels       = seamRels;
                dot.EvalPoints = seamPts;
                dot.Normals    = seamNormals;
                dot.hasKink    = seamKink;
                dot.CalculateMinMaxDeviations();
                dot.CalculateMinMaxPoints();
                // A dot that cannot make a text dot is dropped before the user string is written
                // or the dot is recorded.
                if (!dot.TryMakeTextDot(out var textDot)) continue;

                var surfaceSeamId = dot.id.ToString();

                TestSurface.SetUserString(surfaceSeamId, surfaceSeamId);

                dot.Surfaces.Add(TestSurface);
                dot.Surfaces.Add(TestSurface);

                _dotIndex.Add(dot.Position);
                Model.EvaluationDots.Add(dot);

                i1++;

                if (!fromGripDrag)
                    StatusBar.UpdateProgressMeter(i1, true);
            }

            // Phase 2: untrimmed edges — build candidate intervals from overlap, fallback,
            // and pull-to-surface strategies, then merge them into non-overlapping runs.

            var covers = new List<(Curve edge, Curve targetCurve, BrepFace targetFace, Point3d midPt)>();

            foreach (var (edgeCrv, edgeUntrimmed) in untrimmedCurves)
            {
                if (!fromGripDrag) RhinoApp.Wait();

                if (!Continue)
                {
                    RhinoApp.EscapeKeyPressed -= eh;

                    i = i1;

                    return false;
                }

                var edge = edgeCrv;
                var edgeLength = edge.GetLength();

                if (edgeLength < CurrentProfile.DTol) continue;
                if (surfacesToTest.Count == 0) continue;
                // This skips the expensive interval build when the edge's midpoint is already
                // covered by a dot.
                if (_dotIndex.AnyWithin(edge.PointAtMid, CurrentProfile.DTol)) continue;

                var rawIntervals = BuildCoverIntervals(edge, edgeUntrimmed, surfacesToTest);

                if (rawIntervals.Count == 0) continue;

                var edgeDom = edge.Domain;

                // This converts DTol of arc length into parameter units, assuming the
                // parameterisation is roughly uniform. For example, a 50-unit edge with domain
                // [0,1] and a DTol of 0.1 gives a parPad of 0.002. An edge no longer than DTol is
                // skipped above, so the fallback to the full domain length does not occur here.
                var parPad = edgeLength > CurrentProfile.DTol ? CurrentProfile.DTol / edgeLength * edgeDom.Length : edgeDom.Length;

                var minSeg = CurrentProfile.DTol;

                var merged = MergeCoverIntervals(rawIntervals, edge, edgeDom, parPad, minSeg, CurrentProfile.DTol);

                foreach (var iv in merged)
                {
                    var subEdge = edge.Trim(new Interval(iv.T0, iv.T1)) ?? edge;
                    var midPt   = subEdge.PointAtMid;

                    // Each accepted run's midpoint goes into the index right away, so later runs
                    // and edges in this pass will not stack a second dot on it.
                    if (_dotIndex.AnyWithin(midPt, CurrentProfile.DTol)) continue;

                    _dotIndex.Add(midPt);

                    covers.Add((subEdge, iv.TargetCurve, iv.TargetFace, midPt));
                }
            }

            foreach (var (edge, targetCurve, closestBrep, midPt) in covers)
            {
                // Unlike the earlier loops, this Wait also runs during grip drags.
                RhinoApp.Wait();

                if (!Continue)
                {
                    RhinoApp.EscapeKeyPressed -= eh;

                    i = i1;

                    return false;
                }

                // This skips a pair already evaluated from the other face's side. It matches a dot
                // with the same two faces in either order within DMax. The dot scan is linear
                // because the spatial index holds positions, not face pairs.
                if (Model.EvaluationDots.Any(d => d.Surfaces.Count == 2
                                              && ((ReferenceEquals(d.Surfaces[0], closestBrep) && ReferenceEquals(d.Surfaces[1], TestSurface))
                                                  || (ReferenceEquals(d.Surfaces[1], closestBrep) && ReferenceEquals(d.Surfaces[0], TestSurface)))
                                              && d.Position.DistanceTo(midPt) <= CurrentProfile.DMax))
                    continue;

                var dot = new EvalDot(Model, midPt, i1) { Position = midPt };

                Deviations(TestSurface, closestBrep, edge, targetCurve,
                           out var pts, out var dist, out var angles, out var rels, out var normals, out var kink);
                dot.Edges.Add(edge);
                dot.Edges.Add(targetCurve);
                dot.Dists = dist;
                dot.Angles = angles;
                dot.Rels = rels;
                dot.EvalPoints = pts;
                dot.Normals = normals;
                dot.hasKink = kink;
                dot.CalculateMinMaxDeviations();
                dot.CalculateMinMaxPoints();

                var surfaceSeamId = dot.id.ToString();

                // set user strings for both surfaces so we can refresh their hosts when this dot moves
                closestBrep.SetUserString(surfaceSeamId, surfaceSeamId);
                dot.Surfaces.Add(closestBrep);

                TestSurface.SetUserString(surfaceSeamId, surfaceSeamId);
                dot.Surfaces.Add(TestSurface);

                if (!dot.TryMakeTextDot(out var textDot)) continue;

                Model.EvaluationDots.Add(dot);

                i1++;

                if (!fromGripDrag)
                    StatusBar.UpdateProgressMeter(i1, true);
            }

            RhinoApp.EscapeKeyPressed -= eh;

            i = i1;

            return true;
        }

        /// <summary>
        ///     Joint pass over all queued brep faces that share an underlying brep. For each such group,
        ///     walk every face's adjacent edges and only evaluate edges that are interior to the group —
        ///     i.e. their trim indices split into exactly two distinct trims whose FaceIndex is in the
        ///     group. Edges with a single trim (outer brep boundary) or trims on faces outside the group
        ///     are left for the per-face pass to handle. This avoids the per-face pass double-processing
        ///     seams between joined sub-faces.
        /// </summary>
        private bool AnalyseJoinedEdges(RhinoDoc doc, IList<BrepFace> allFaces, ref int i)
        {
            var groups = allFaces
                         .GroupBy(f => f.Brep)
                         .Where(g => g.Count() > 1);

            var Continue = true;
            EventHandler eh = (_, _) => Continue = false;

            RhinoApp.EscapeKeyPressed += eh;

            foreach (var group in groups)
            {
                var groupFaces = group.ToList();
                var brep       = group.Key;
                var byIndex    = groupFaces.ToDictionary(f => f.FaceIndex);
                var indexSet   = new HashSet<int>(byIndex.Keys);
                var visited    = new HashSet<int>();

                foreach (var face in groupFaces)
                {
                    foreach (var ei in face.AdjacentEdges())
                    {
                        RhinoApp.Wait();

                        if (!Continue)
                        {
                            RhinoApp.EscapeKeyPressed -= eh;

                            return false;
                        }

                        // An edge is reached once from each face it borders, so the visited set
                        // makes sure it is evaluated only once.
                        if (!visited.Add(ei)) continue;

                        var edge = brep.Edges[ei];
                        var ti   = edge.TrimIndices();

                        // Only inner edges of the group — both sides live on faces in this group.
                        if (ti.Length != 2) continue;

                        var faceA = brep.Trims[ti[0]].Face.FaceIndex;
                        var faceB = brep.Trims[ti[1]].Face.FaceIndex;

                        // A trim pair on one face is a seam, which the per-face seam pass handles.
                        if (faceA == faceB) continue;
                        // Edges that border a face outside the group are left to
                        // AnalyseSingleFace.
                        if (!indexSet.Contains(faceA) || !indexSet.Contains(faceB)) continue;

                        var surfA = byIndex[faceA];
                        var surfB = byIndex[faceB];
                        var curve = edge.ToNurbsCurve();

                        if (curve.GetLength() < doc.ModelAbsoluteTolerance) continue;

                        var midPt = curve.PointAtMid;

                        if (_dotIndex.AnyWithin(midPt, CurrentProfile.DTol)) continue;

                        // Both faces use the same edge curve as their edge. Distances therefore
                        // come out as zero, and only normal and curvature continuity are measured.
                        Deviations(surfA, surfB, curve, curve,
                                   out var pts, out var dist, out var angles, out var rels, out var normals, out var kink);

                        var dot = new EvalDot(Model, midPt, i)
                        {
                            Position   = midPt,
                            Dists      = dist,
                            Angles     = angles,
                            Rels       = rels,
                            EvalPoints = pts,
                            Normals    = normals,
                            hasKink    = kink
                        };

                        dot.Edges.Add(curve);
                        dot.Edges.Add(curve);
                        dot.CalculateMinMaxDeviations();
                        dot.CalculateMinMaxPoints();

                        if (!dot.TryMakeTextDot(out var textDot)) continue;

                        var surfaceSeamId = dot.id.ToString();

                        surfA.SetUserString(surfaceSeamId, surfaceSeamId);
                        dot.Surfaces.Add(surfA);

                        surfB.SetUserString(surfaceSeamId, surfaceSeamId);
                        dot.Surfaces.Add(surfB);

                        _dotIndex.Add(dot.Position);
                        Model.EvaluationDots.Add(dot);

                        i++;

                        StatusBar.UpdateProgressMeter(i, true);
                    }
                }
            }

            RhinoApp.EscapeKeyPressed -= eh;

            return true;
        }

        /// <summary>
        ///     Intersects the adjacent edges of testsrf, nearest to the midpoint of curveToMatch first,
        ///     with curveToMatch and hands back the first edge whose overlap is longer than DTol,
        ///     together with the overlap parameters on curveToMatch. testCurve stays null when no
        ///     edge overlaps far enough.
        /// </summary>
        private void AnalyzeOverlaps(BrepFace testsrf, Curve curveToMatch, out double overlapStart, out double overlapEnd, out Curve testCurve)
        {
            var searchTol = CurrentProfile.DMax;

            overlapStart = RhinoMath.UnsetValue;
            overlapEnd   = RhinoMath.UnsetValue;
            testCurve    = null;

            // Candidate edges are tried nearest-first, measured from the target's midpoint. The
            // method returns on the first one with a long enough overlap, so the ordering decides
            // which edge wins when several qualify.
            foreach (var edge in testsrf.AdjacentEdges().Select(ei => testsrf.Brep.Edges[ei]).ToList().OrderBy(edge =>
                                        {
                                            var targetMid = curveToMatch.PointAtMid;

                                            edge.ClosestPoint(targetMid, out var tMid);

                                            return GetDistance(targetMid, edge.PointAt(tMid));
                                        }).ToList())
            {
                var intersections = Intersection.CurveCurve(edge, curveToMatch, CurrentProfile.DTol, searchTol);

                var foundSurfaceOrShell = false;
                var bestLength = -1d;
                var bestIv = Interval.Unset;

                // Track the longest overlap and the span of all overlaps on both curves.
                var bestOverlapStart = RhinoMath.UnsetValue;
                var bestOverlapEnd = RhinoMath.UnsetValue;
                var spanMinOverlapStart = double.MaxValue;
                var spanMaxOverlapStart = double.MinValue;
                var spanMinOverlapEnd = double.MaxValue;
                var spanMaxOverlapEnd = double.MinValue;

                for (var i = 0; i < intersections.Count; i++)
                {
                    var ev = intersections[i];

                    if (!ev.IsOverlap) continue;

                    var ivA = ev.OverlapA;
                    var ivB = ev.OverlapB;

                    // The longest overlap on the edge is kept for open edges. Its start is
                    // ParameterB and its end is OverlapB.T1, both on curveToMatch.
                    if (ivA.Length > bestLength)
                    {
                        bestLength       = ivA.Length;
                        bestIv           = ivA;
                        bestOverlapStart = ev.ParameterB;
                        bestOverlapEnd   = ev.OverlapB.T1;
                    }

                    // For closed edges, the span of all overlaps is tracked instead. A closed
                    // curve can report its overlap split into several pieces at the seam.
                    if (ivA.T0 < spanMinOverlapStart) spanMinOverlapStart = ivA.T0;
                    if (ivA.T1 > spanMaxOverlapStart) spanMaxOverlapStart = ivA.T1;
                    if (ivB.T0 < spanMinOverlapEnd)   spanMinOverlapEnd   = ivB.T0;
                    if (ivB.T0 > spanMaxOverlapEnd)   spanMaxOverlapEnd   = ivB.T1;

                    foundSurfaceOrShell = true;
                }

                if (foundSurfaceOrShell)
                {
                    // This is the average arc length per unit of parameter, used to turn the
                    // parameter span into an approximate length. For example, a 20-unit edge over
                    // domain [0,4] gives 5, so a span of 0.01 is about 0.05 units.
                    var edgeTol = edge.GetLength() / edge.Domain.Length;
                    var Ov      = 0.0;

                    if (edge.IsClosed)
                    {
                        Ov           = spanMaxOverlapStart - spanMinOverlapStart;
                        overlapStart = spanMinOverlapEnd;
                        overlapEnd   = spanMaxOverlapEnd;
                    }
                    else
                    {
                        Ov           = bestIv.Length;
                        overlapStart = bestOverlapStart;
                        overlapEnd   = bestOverlapEnd;
                    }

                    // Only an overlap at least DTol long counts as a match. A shorter one leaves
                    // testCurve null and moves on to the next edge.
                    if (Ov * edgeTol < CurrentProfile.DTol)
                    {
                        testCurve = null;
                    }
                    else
                    {
                        testCurve = edge;
                    }

                    if (testCurve != null) return;
                }
            }
        }

        /// <summary>
        ///     Sample-based fallback for gaps the intersection path can't bridge. For each adjacent edge
        ///     of the candidate surface, samples curveToMatch at a set of parameters and finds the longest
        ///     run of consecutive samples within DMax of that edge. The edge whose run has the smallest
        ///     average distance becomes the overlap. Use when AnalyzeOverlaps returns null but closeness
        ///     clearly exists over some stretch of the edge.
        /// </summary>
        private void AnalyzeOverlapsSampleFallback(BrepFace testsrf, Curve curveToMatch, out double overlapStart, out double overlapEnd, out Curve testCurve)
        {
            overlapStart = RhinoMath.UnsetValue;
            overlapEnd   = RhinoMath.UnsetValue;
            testCurve    = null;

            var dMax = CurrentProfile.DMax;
            var dTol = CurrentProfile.DTol;

            // DivideByCount includes both ends, so PAIRING_SAMPLES segments give 13 sample points.
            var paramsT = curveToMatch.DivideByCount(PAIRING_SAMPLES, true);

            if (paramsT == null || paramsT.Length < 2) return;

            var samples = new Point3d[paramsT.Length];

            for (var s = 0; s < paramsT.Length; s++)
                samples[s] = curveToMatch.PointAt(paramsT[s]);

            var targetMid = curveToMatch.PointAtMid;

            var candidates = testsrf.AdjacentEdges().Select(ei => testsrf.Brep.Edges[ei]).ToList();

            BrepEdge bestEdge  = null;
            var      bestScore = double.MaxValue;
            var      bestStart = RhinoMath.UnsetValue;
            var      bestEnd   = RhinoMath.UnsetValue;

            foreach (var edge in candidates)
            {
                var edgeCrv = edge.ToNurbsCurve();

                if (edgeCrv == null) continue;

                if (!edgeCrv.ClosestPoint(targetMid, out var tMid)) continue;

                // This quick reject skips edges whose nearest point to the target midpoint is
                // further than DMax. A real match that lies only near the target's ends can be
                // skipped by it.
                if (GetDistance(targetMid, edgeCrv.PointAt(tMid)) > dMax) continue;

                var bestRunStart    = -1;
                var bestRunLen      = 0;
                var bestRunStartIdx = -1;
                var bestRunLenIdx   = 0;
                var bestRunSum      = 0.0;
                var runSum          = 0.0;

                for (var i = 0; i < samples.Length; i++)
                {
                    var d = edgeCrv.ClosestPoint(samples[i], out var tSample)
                                ? GetDistance(samples[i], edgeCrv.PointAt(tSample))
                                : double.MaxValue;

                    // This finds the longest unbroken run of samples within DMax, along with the
                    // sum of their distances. The run still open at the end of the loop is checked
                    // after the loop.
                    if (d <= dMax)
                    {
                        if (bestRunLenIdx == 0) bestRunStartIdx = i;
                        bestRunLenIdx++;
                        runSum += d;
                    }
                    else
                    {
                        if (bestRunLenIdx > bestRunLen)
                        {
                            bestRunLen   = bestRunLenIdx;
                            bestRunStart = bestRunStartIdx;
                            bestRunSum   = runSum;
                        }

                        bestRunLenIdx   = 0;
                        bestRunStartIdx = -1;
                        runSum          = 0.0;
                    }
                }

                if (bestRunLenIdx > bestRunLen)
                {
                    bestRunLen   = bestRunLenIdx;
                    bestRunStart = bestRunStartIdx;
                    bestRunSum   = runSum;
                }

                // A run needs at least two samples to define a parameter interval.
                if (bestRunLen < 2) continue;

                var lastIdx = bestRunStart + bestRunLen - 1;
                var subIv   = new Interval(paramsT[bestRunStart], paramsT[lastIdx]);

                if (curveToMatch.GetLength(subIv) < dTol) continue;

                var avgDist = bestRunSum / bestRunLen;

                // Among edges with a valid run, the one with the smallest average distance wins.
                // Ties keep the edge seen first.
                if (avgDist >= bestScore) continue;

                bestScore = avgDist;
                bestEdge  = edge;

                // The returned parameters are the run's end sample parameters on curveToMatch,
                // as in the other paths.
                bestStart = paramsT[bestRunStart];
                bestEnd   = paramsT[lastIdx];
            }

            if (bestEdge == null) return;

            testCurve    = bestEdge;
            overlapStart = bestStart;
            overlapEnd   = bestEnd;
        }

        private bool Deviations(BrepFace SurfaceA, BrepFace SurfaceB,
                                Curve SurfaceEdgeA, Curve SurfaceEdgeB,
                                out List<Point3d> pts,
                                out List<double> distances,
                                out List<double> angles,
                                out List<double> relatives,
                                out List<Vector3d> normals,
                                out bool hasKink)
        {
            GetEdgeTangents(SurfaceEdgeA, SurfaceEdgeB, out var points1, out var points2, out var edgeTangents);

            var tempDist     = new List<double>();
            var tempNormals  = new List<Vector3d>();
            var tempAngles   = new List<double>();
            var tempRelative = new List<double>();

            var tempkink = false;

            // Samples come from the first edge, and each is paired with its closest point on the
            // second edge by index. GetEdgeTangents skips samples whose projection fails, which
            // leaves points2 shorter than points1 and this indexing assuming equal counts.
            for (var i = 0; i < points1.Count; i++)
            {
                tempDist.Add(GetDistance(points1[i], points2[i]));

                var p1 = SurfaceA.ClosestPoint(points1[i], out var u1, out var v1);
                Vector3d n1;

                if (p1)
                {
                    var k1 = SurfaceA.CurvatureAt(u1, v1);
                    n1 = k1 != null && !SurfaceA.IsAtSingularity(u1, v1, false) ? k1.Normal : Vector3d.Unset;
                }
                else n1 = Vector3d.Unset;


                // Both surfaces are evaluated at the closest point to the same sample on edge A,
                // so the normals are compared at one location.
                var p2 = SurfaceB.ClosestPoint(points1[i], out var u2, out var v2);
                SurfaceCurvature k2    = null;
                Vector3d         n2 = Vector3d.Unset;

                if (p2)
                {
                    k2 = SurfaceB.CurvatureAt(u2, v2);

                    if (k2 != null && !SurfaceB.IsAtSingularity(u2, v2, false))
                        n2 = k2.Normal;
                }

                tempNormals.Add(n1);

                // When either normal is missing (a failed projection, no curvature, or a singular
                // point), the sample is recorded with a zero angle and a zero relative value. The
                // point and its distance are still kept.
                if (n1 == Vector3d.Unset || n2 == Vector3d.Unset)
                {
                    tempAngles.Add(0.0);

                    tempRelative.Add(0.0);

                    continue;
                }

                var angleBetween = Vector3d.VectorAngle(n1, n2);

                angleBetween = Math.Abs(angleBetween);

                // An angle above 90° is measured against the flipped normal, so opposite face
                // orientations read as a small deviation. The result is always between 0 and 90
                // degrees.
                if (angleBetween > Math.PI / 2) angleBetween = Vector3d.VectorAngle(-n1, n2);

                tempAngles.Add(RhinoMath.ToDegrees(angleBetween));

                var tol = Model.CurrentProfile.ATol;

                var kinkDef = new CurveKinkDefinition(tol, 1.0 - Model.CurrentProfile.CRTol, true, true)
                {
                    CurvatureKinkZeroTolerance = 1.0 / Model.CurrentProfile.FlatRadius
                };

                // The section plane holds the surface normal and is perpendicular to the edge
                // tangent. This measures curvature across the edge on both sides in the same
                // plane.
                var plane1 = Vector3d.CrossProduct(edgeTangents[i], n1);
                plane1.Unitize();

                var plane2 = Vector3d.CrossProduct(n1, plane1);
                plane2.Unitize();

                var sectN1 = bdb(SurfaceA, points1[i], plane2);
                var sectN2 = bdb(SurfaceB, points1[i], plane2);

                var kinked = kinkDef.IsCurvatureKink(sectN1, sectN2);

                if (kinkDef.ComputeCurvatureRadiusRatio(sectN1, sectN2, out var relArg, out var relAngle))
                {
                    // When the curvature directions differ by more than the kink angle, the radius
                    // ratio is ignored and the relative value becomes 1.
                    if (RhinoMath.IsValidDouble(relAngle) && relAngle > kinkDef.KinkAngleDegrees)
                        relArg = 0.0;
                    tempRelative.Add(1.0 - relArg);

                    // The kink flag is only collected when the ratio could be computed.
                    tempkink |= kinked;
                }
                else
                {
                    tempRelative.Add(double.NaN);
                }
            }

            hasKink   = tempkink;
            normals   = tempNormals;
            angles    = tempAngles;
            relatives = tempRelative;
            pts       = points1;
            distances = tempDist;

            return true;
        }

        /// <summary>
        ///     Returns true when one of the edge's trims on this face lies on a side of the face's
        ///     surface domain (West, South, East or North iso status), i.e. the edge is an untrimmed
        ///     surface boundary.
        /// </summary>
        static bool IsUntrimmedBoundary(BrepEdge edge, BrepFace face)
        {
            foreach (var ti in edge.TrimIndices())
            {
                var trim = edge.Brep.Trims[ti];

                if (trim.Face.FaceIndex != face.FaceIndex) continue;

                var iso = trim.IsoStatus;

                // The test uses the trim on this face. An iso status on a domain side means the
                // edge follows the untrimmed surface boundary.
                if (iso == IsoStatus.West || iso == IsoStatus.East
                                          || iso == IsoStatus.North || iso == IsoStatus.South)
                    return true;
            }

            return false;
        }

        /// <summary>
        ///     Picks the runs of curveToMatch that are close to one of the supplied surfaces.
        ///     Three strategies:
        ///     <list type="number">
        ///         <item>
        ///             <description>
        ///                 AnalyzeOverlaps — curve/curve intersection against the surface's edges.
        ///             </description>
        ///         </item>
        ///         <item>
        ///             <description>
        ///                 AnalyzeOverlapsSampleFallback — per-sample closest-point fallback for stretches the
        ///                 first algorithm missed.
        ///             </description>
        ///         </item>
        ///         <item>
        ///             <description>
        ///                 PullToBrepFace — when no surface matched and the edge is an untrimmed boundary,
        ///                 pull the edge onto each surface and pair it with the pulled copy.
        ///             </description>
        ///         </item>
        ///     </list>
        ///     All surfaces are processed so non-contiguous closeness runs (e.g. a target crossed by the
        ///     test surface in two separate places) are captured per-interval.
        /// </summary>
        private List<CoverInterval> BuildCoverIntervals(Curve edge, bool untrimmed, IList<BrepFace> surfacesToTest)
        {
            var results       = new List<CoverInterval>();
            var edgeLength    = edge.GetLength();
            var edgeBbox      = edge.GetBoundingBox(false);

            edgeBbox.Inflate(CurrentProfile.DMax);

            foreach (var target in surfacesToTest)
            {
                if (target == null) continue;

                // Broad-phase: skip surfaces whose bbox can't possibly be within DMax of the
                // edge's bbox.
                if (edgeBbox.IsValid)
                {
                    var srfBbox = target.GetBoundingBox(false);
                    if (!BoundingBox.Intersection(edgeBbox, srfBbox).IsValid) continue;
                }

                AnalyzeOverlaps(target, edge, out var ovStart, out var ovEnd, out var matchCurve);

                // The source is recorded so that MergeCoverIntervals can let intersection overlaps
                // take priority over fallback matches.
                var source = CoverInterval.SrcOverlap;

                if (matchCurve == null)
                {
                    AnalyzeOverlapsSampleFallback(target, edge, out ovStart, out ovEnd, out matchCurve);
                    source = CoverInterval.SrcFallback;
                }

                if (matchCurve == null) continue;

                var lo = Math.Min(ovStart, ovEnd);
                var hi = Math.Max(ovStart, ovEnd);
                var dom = edge.Domain;

                // On a closed edge, an overlap shorter than DTol is taken to cover the whole edge.
                if (edge.IsClosed && edge.GetLength(new Interval(lo, hi)) < CurrentProfile.DTol)
                {
                    lo = dom.Min;
                    hi = dom.Max;
                }
                // The matched curve has the edge's length and shares its endpoints, so it
                // covers the whole edge.
                else if (Math.Abs(edgeLength - matchCurve.GetLength()) <= CurrentProfile.DTol
                    && EdgesShareEndpoints(edge, matchCurve, CurrentProfile.DTol))
                {
                    lo = dom.Min;
                    hi = dom.Max;
                }

                results.Add(new CoverInterval(lo, hi, target, matchCurve, source));
            }

            // Nothing matched — try pulling the edge onto each target surface.
            if (results.Count == 0 & untrimmed)
            {
                TryPullEdgeToSurfaceAll(surfacesToTest, edge, results);
            }

            return results;
        }

        static bool EdgesShareEndpoints(Curve edge, Curve tc, double tol)
        {
            var aStart = edge.PointAtStart;
            var aEnd   = edge.PointAtEnd;
            var bStart = tc.PointAtStart;
            var bEnd   = tc.PointAtEnd;

            // Endpoints may match in either direction, so reversed curves count as sharing their
            // ends.
            return (aStart.DistanceTo(bStart) <= tol && aEnd.DistanceTo(bEnd) <= tol)
                || (aStart.DistanceTo(bEnd)   <= tol && aEnd.DistanceTo(bStart) <= tol);
        }

        /// <summary>
        ///     For edges that no candidate surface matched, runs Curve.PullToBrepFace against each
        ///     candidate and emits the pulled copy as a fallback target curve.
        ///     The pulled curve lies on the target's surface and its closest-point back to the original
        ///     edge produces a run that can seed pairing.
        /// </summary>
        private void TryPullEdgeToSurfaceAll(
                IList<BrepFace> candidates,
                Curve edge,
                List<CoverInterval> results)
        {
            var dtol   = CurrentProfile.DTol;
            var length = edge.GetLength();

            if (length <= dtol) return;

            var dom    = edge.Domain;
            // Same conversion as in AnalyseSingleFace. It is used to join pulled pieces that lie
            // within DTol of arc length of each other.
            var parPad = length > dtol ? dtol / length * dom.Length : dom.Length;

            var edgeBbox = edge.GetBoundingBox(false);

            edgeBbox.Inflate(CurrentProfile.DMax);

            foreach (var target in candidates)
            {
                if (target == null) continue;

                // Cheap broad-phase reject before PullToBrepFace — the pull is expensive and
                // guaranteed to fail for surfaces that can't possibly be near the edge.
                if (edgeBbox.IsValid)
                {
                    var srfBbox = target.GetBoundingBox(false);

                    if (!BoundingBox.Intersection(edgeBbox, srfBbox).IsValid) continue;
                }

                var pulled = edge.PullToBrepFace(target, dtol);

                if (pulled == null) continue;

                // Pair up each pulled sub-curve with the parameter interval it spans on the edge.
                var pairs = new List<(Curve pulled, double t0, double t1)>();

                foreach (var pc in pulled)
                {
                    if (pc == null) continue;
                    if (pc.GetLength() < dtol) continue;

                    // The pulled piece's endpoints are projected back onto the edge to find which
                    // parameter range it covers. A failed projection drops the piece.
                    if (!edge.ClosestPoint(pc.PointAtStart, out var t0)) continue;
                    if (!edge.ClosestPoint(pc.PointAtEnd,   out var t1)) continue;

                    var lo = Math.Min(t0, t1);
                    var hi = Math.Max(t0, t1);

                    if (edge.GetLength(new Interval(lo, hi)) < dtol) continue;

                    // Accept a pulled sub-curve only if its maximum distance to the edge
                    // over its span is within DMax.
                    if (!Curve.GetDistancesBetweenCurves(
                        edge.Trim(new Interval(lo, hi)) ?? edge,
                        pc, dtol,
                        out var maxDist, out _, out _, out _, out _, out _)) continue;

                    if (maxDist > CurrentProfile.DMax) continue;

                    pairs.Add((pc, lo, hi));
                }

                if (pairs.Count == 0) continue;

                // Sort by start parameter and group sub-curves whose intervals overlap or lie
                // within parPad of each other; each group becomes one interval.
                pairs.Sort((a, b) => a.t0.CompareTo(b.t0));

                var groups = new List<List<(Curve pulled, double t0, double t1)>>
                {
                    new() { pairs[0] }
                };

                var curMax = pairs[0].t1;

                for (var pi = 1; pi < pairs.Count; pi++)
                {
                    var p = pairs[pi];

                    // The pairs are sorted by t0, and curMax holds the furthest end reached by the
                    // current group. A piece that starts before curMax + parPad is therefore part
                    // of that group, even if it only touches an earlier piece.
                    if (p.t0 <= curMax + parPad)
                    {
                        groups[groups.Count - 1].Add(p);
                        curMax = Math.Max(curMax, p.t1);
                        continue;
                    }

                    groups.Add(new List<(Curve pulled, double t0, double t1)> { p });
                    curMax = p.t1;
                }

                // Stretch each group's interval to an edge end when the remainder is shorter
                // than dtol, and join the group's sub-curves into one target curve where possible.
                foreach (var grp in groups)
                {
                    var lo = grp.Min(g => g.t0);
                    var hi = grp.Max(g => g.t1);

                    // This snaps group ends to the edge ends when the leftover stub is within
                    // dtol. It matches the end-stub rule in MergeCoverIntervals.
                    if (edge.GetLength(new Interval(dom.Min, lo)) <= dtol) lo = dom.Min;
                    if (edge.GetLength(new Interval(hi, dom.Max)) <= dtol) hi = dom.Max;

                    Curve groupCurve;

                    if (grp.Count == 1)
                    {
                        groupCurve = grp[0].pulled;
                    }
                    else
                    {
                        // The joined curve is used only when the pieces join into exactly one
                        // curve. Otherwise the longest single piece stands for the whole group,
                        // even though its extent is shorter than the lo–hi interval.
                        var joined = Curve.JoinCurves(grp.Select(g => g.pulled).ToArray(), Math.Max(dtol, CurrentProfile.DMax));

                        groupCurve = joined != null && joined.Length == 1
                                         ? joined[0]
                                         : grp.OrderByDescending(g => g.pulled.GetLength()).First().pulled;
                    }

                    results.Add(new CoverInterval(lo, hi, target, groupCurve, CoverInterval.SrcPull));
                }
            }
        }

        /// <summary>
        ///     Merges multiple candidate intervals on the same edge into a minimal set of non-overlapping,
        ///     non-adjacent runs. Rules:
        ///     <list type="number">
        ///         <item>
        ///             <description>
        ///                 Clamp to the edge domain; expand small end-stub overlaps up to the nearest
        ///                 edge domain end.
        ///             </description>
        ///         </item>
        ///         <item>
        ///             <description>
        ///                 For overlapping intervals from different surfaces, the same edge parameters
        ///                 can only pair with one surface — so claim them for the higher-priority one
        ///                 and subtract the claimed range from other intervals.
        ///             </description>
        ///         </item>
        ///         <item>
        ///             <description>
        ///                 Merge adjacent intervals whose parameter gap is within a small window
        ///                 (≤ DTol of the edge arc, expressed in parameter space) and which share a
        ///                 target. Drop anything shorter than DTol.
        ///             </description>
        ///         </item>
        ///     </list>
        /// </summary>
        static List<CoverInterval> MergeCoverIntervals(
                List<CoverInterval> raw,
                Curve edge,
                Interval dom,
                double parPad,
                double minSeg,
                double tol)
        {
            var clipped = new List<CoverInterval>();

            foreach (var iv in raw)
            {
                // The interval is clamped to the edge domain first. Ends that come within tol of
                // arc length of a domain end are then snapped to that end.
                var lo = Math.Max(iv.T0, dom.Min);
                var hi = Math.Min(iv.T1, dom.Max);

                // End-stub expansion: a sub-DTol end stub that clips an interval short of the
                // edge end is treated as noise — expand up to the edge end.
                if (edge.GetLength(new Interval(dom.Min, lo)) <= tol) lo = dom.Min;
                if (edge.GetLength(new Interval(hi, dom.Max)) <= tol) hi = dom.Max;

                // An interval that collapses to zero or negative width after clamping is dropped.
                if (hi - lo <= 0) continue;

                clipped.Add(new CoverInterval(lo, hi, iv.TargetFace, iv.TargetCurve, iv.Priority));
            }

            if (clipped.Count == 0) return clipped;

            // Sort by priority first, then length desc so higher-priority surfaces claim their
            // overlap ranges before lower-priority ones subtract theirs away. Source 0 is the
            // intersection overlap path; 1 is the sample fallback; 2 is the pulled-to-surface
            // fallback (only fires when no other source found overlap).
            var ordered = clipped
                          .OrderBy(iv => iv.Priority)
                          .ThenByDescending(iv => iv.Length)
                          .ThenBy(iv => iv.T0)
                          .ToList();

            var claimed = new List<CoverInterval>();

            // Each interval gives up only the parameter ranges already claimed before it, so the
            // claimed list never holds two overlapping runs.
            foreach (var iv in ordered)
            {
                claimed.AddRange(SubtractClaimed(iv, claimed).ToList());
            }

            // The merge pass below only compares each run with the one before it, so the runs must
            // be in parameter order first.
            claimed.Sort((x, y) => x.T0.CompareTo(y.T0));

            var final = new List<CoverInterval>();

            foreach (var iv in claimed)
            {
                if (final.Count > 0)
                {
                    var lastIv = final[final.Count - 1];

                    // Neighbouring runs are joined only when they point at the same face and the
                    // same curve instance, and the gap between them is at most parPad. The joined
                    // run keeps the smaller (stronger) priority.
                    if (ReferenceEquals(lastIv.TargetFace, iv.TargetFace)
                        && ReferenceEquals(lastIv.TargetCurve, iv.TargetCurve)
                        && (iv.T0 <= lastIv.T1 + parPad))
                    {
                        final[final.Count - 1] = new CoverInterval(lastIv.T0, Math.Max(lastIv.T1, iv.T1),
                                                                   lastIv.TargetFace, lastIv.TargetCurve,
                                                                   Math.Min(lastIv.Priority, iv.Priority));
                        continue;
                    }
                }

                final.Add(iv);
            }

            // The length test is on arc length, not parameter length, so a short filter still
            // works on curves with uneven parameterisation.
            return final.Where(iv => edge.GetLength(new Interval(iv.T0, iv.T1)) >= minSeg).ToList();
        }

        /// <summary>
        ///     Splits an interval at the parameters of any already-claimed intervals that overlap it,
        ///     returning the remainder segments. Used to drop overlap ranges that a higher-priority
        ///     surface already owns so they don't get paired with a second surface.
        /// </summary>
        static IEnumerable<CoverInterval> SubtractClaimed(CoverInterval iv, List<CoverInterval> claimed)
        {
            var cursor = iv.T0;

            // Claimed intervals are walked in start order, and the cursor marks how far the
            // incoming interval is already covered. Each gap in front of a claimed run is given
            // back as a separate piece. For example, an input of [0,10] against claims [2,4] and
            // [6,7] yields [0,2], [4,6] and [7,10].
            foreach (var c in claimed.Where(c => c.T1 > iv.T0 && c.T0 < iv.T1).OrderBy(c => c.T0))
            {
                if (c.T0 > cursor)
                    yield return new CoverInterval(cursor, c.T0, iv.TargetFace, iv.TargetCurve, iv.Priority);

                if (c.T1 > cursor) cursor = c.T1;

                if (cursor >= iv.T1) break;
            }

            // The tail past the last claimed run is kept, and so is the whole interval when
            // nothing overlaps it.
            if (cursor < iv.T1)
                yield return new CoverInterval(cursor, iv.T1, iv.TargetFace, iv.TargetCurve, iv.Priority);
        }

        /// <summary>
        ///     Variant for seam edges whose two trims lie on the same BrepFace: samples the edge, maps
        ///     each sample to the UVs of both trims and compares the surface normals and sectional
        ///     curvatures on either side of the seam. Distances are zero since both sides share the edge.
        /// </summary>
        private bool DeviationsSeam(BrepFace face, BrepTrim trim0, BrepTrim trim1, BrepEdge seamEdge,
                                    out List<Point3d> pts,
                                    out List<double> distances,
                                    out List<double> angles,
                                    out List<double> relatives,
                                    out List<Vector3d> normals,
                                    out bool hasKink)
        {
            pts = new List<Point3d>();
            distances = new List<double>();
            angles = new List<double>();
            relatives = new List<double>();
            normals = new List<Vector3d>();

            var hasAnyKink = false;

            // Samples uses DivideByCount with ends included, so a setting of N gives N+1 points
            // along the seam. An edge too short to divide leaves all lists empty.
            var paramsEdge = seamEdge.DivideByCount(CurrentProfile.Samples, true);

            if (paramsEdge == null)
            {
                hasKink = false;
                return false;
            }

            var kinkDef = new CurveKinkDefinition(Model.CurrentProfile.ATol, 1.0 - Model.CurrentProfile.CRTol, true, true)
            {
                CurvatureKinkZeroTolerance = 1.0 / Model.CurrentProfile.FlatRadius
            };

            foreach (var t in paramsEdge)
            {
                var edgePt = seamEdge.PointAt(t);

                pts.Add(edgePt);
                distances.Add(0.0);

                // Map edge sample to each trim's UV. A trim sharing this edge exposes the
                // correct 2D parameter for the same 3D point.
                if (!trim0.GetTrimParameter(t, out var s0) || !trim1.GetTrimParameter(t, out var s1))
                {
                    normals.Add(Vector3d.Unset);
                    angles.Add(0.0);
                    relatives.Add(double.NaN);
                    continue;
                }

                var p0 = trim0.PointAt(s0);
                var p1 = trim1.PointAt(s1);
                var u0 = p0.X;
                var v0 = p0.Y;
                var u1 = p1.X;
                var v1 = p1.Y;

                // Normals at a singular point such as a pole are not defined, so the sample is
                // kept with an unset normal and no curvature ratio.
                if (face.IsAtSingularity(u0, v0, false) || face.IsAtSingularity(u1, v1, false))
                {
                    normals.Add(Vector3d.Unset);
                    angles.Add(0.0);
                    relatives.Add(double.NaN);
                    continue;
                }

                // Normal angle across the seam, measured on the face's own surface.
                var curvatureA = face.CurvatureAt(u0, v0);
                var curvatureB = face.CurvatureAt(u1, v1);
                var n0 = curvatureA?.Normal ?? Vector3d.Unset;
                var n1 = curvatureB?.Normal ?? Vector3d.Unset;

                normals.Add(n0);

                if (n0 == Vector3d.Unset || n1 == Vector3d.Unset)
                {
                    angles.Add(0.0);
                    relatives.Add(double.NaN);
                    continue;
                }

                var angleBetween = Vector3d.VectorAngle(n0, n1);

                angleBetween = Math.Abs(angleBetween);

                // Same folding as in Deviations: the angle is kept within 0–90 degrees regardless
                // of normal direction.
                if (angleBetween > Math.PI / 2.0) angleBetween = Vector3d.VectorAngle(-n0, n1);

                angles.Add(RhinoMath.ToDegrees(angleBetween));

                // Section plane from the edge tangent and the normal on the first side; both
                // trims share the surface, so the same plane is used on each side of the seam.
                var tan = seamEdge.TangentAt(t);
                var plane1 = Vector3d.CrossProduct(tan, n0);

                plane1.Unitize();

                var plane2 = Vector3d.CrossProduct(n0, plane1);

                plane2.Unitize();

                // Evaluate the sectional curvature directly at each trim's UV.
                var evalA = face.Evaluate(u0, v0, 2, out _, out var derA);
                var evalB = face.Evaluate(u1, v1, 2, out _, out var derB);

                if (!evalA || !evalB)
                {
                    relatives.Add(double.NaN);
                    continue;
                }

                var sectN0 = default(Vector3d);
                var sectN1 = default(Vector3d);

                // derX[0..4] are the first and second partial derivatives (Su, Sv, Suu, Suv, Svv),
                // which EvaluateSectionalCurvature needs.
                var sectA = RhinoMath.EvaluateSectionalCurvature(derA[0], derA[1], derA[2], derA[3], derA[4], plane2, ref sectN0);
                var sectB = RhinoMath.EvaluateSectionalCurvature(derB[0], derB[1], derB[2], derB[3], derB[4], plane2, ref sectN1);

                if (!sectA || !sectB)
                {
                    relatives.Add(double.NaN);
                    continue;
                }

                var kinked = kinkDef.IsCurvatureKink(sectN0, sectN1);

                if (kinkDef.ComputeCurvatureRadiusRatio(sectN0, sectN1, out var relArg, out var relAngle))
                {
                    if (RhinoMath.IsValidDouble(relAngle) && relAngle > kinkDef.KinkAngleDegrees)
                        relArg = 0.0;
                    relatives.Add(1.0 - relArg);
                    hasAnyKink |= kinked;
                }
                else
                {
                    relatives.Add(double.NaN);
                }
            }

            hasKink = hasAnyKink;

            return true;
        }

        /// <summary>
        ///     Pairing between the two edge curves
        /// </summary>
        private bool GetEdgeTangents(Curve curveA, Curve curveB, out List<Point3d> pts_A, out List<Point3d> pts_B, out List<Vector3d> edgeTangents)
        {
            var paramsA = curveA.DivideByCount(CurrentProfile.Samples, true);

            var tempEdgePoints = new List<Point3d>();
            var tempEdgeTangents = new List<Vector3d>();

            foreach (var t in paramsA)
            {
                var point3d = curveA.PointAt(t);

                tempEdgePoints.Add(point3d);

                var vector3d = curveA.TangentAt(t);

                tempEdgeTangents.Add(vector3d);
            }

            var tempClosestPoints = new List<Point3d>();

            foreach (var edgePoint in tempEdgePoints)
            {
                var edgeCey = curveB.ClosestPoint(edgePoint, out var t);

                if (!edgeCey)
                    continue;

                var closestEdgePoint = curveB.PointAt(t);

                tempClosestPoints.Add(closestEdgePoint);
            }

            pts_A = tempEdgePoints;
            pts_B = tempClosestPoints;
            edgeTangents = tempEdgeTangents;

            return true;
        }

        /// <summary>
        /// Returns the curvature vector of surf cut by the plane with normal secPlane at the point
        /// nearest evalPt, or Vector3d.Unset when evaluation fails.
        /// </summary>
        internal static Vector3d bdb(Surface surf, Point3d evalPt, Vector3d secPlane)
        {
            // The closest-point result is not checked, so a failed projection evaluates at
            // whatever u and v come back.
            surf.ClosestPoint(evalPt, out var u, out var v);

            if (!surf.Evaluate(u, v, 2, out _, out var srfDer)) return Vector3d.Unset;

            var vector3d = default(Vector3d);

            if (!RhinoMath.EvaluateSectionalCurvature(srfDer[0], srfDer[1], srfDer[2], srfDer[3], srfDer[4], secPlane, ref vector3d)) return Vector3d.Unset;

            return vector3d;
        }

        /// <summary>
        ///     Spatial hash grid keyed by position divided by cell size, storing raw positions per
        ///     cell, for the check "are there any dots within DTol of this point?".
        ///     Lookup queries the 27 cells around the query point — sufficient to catch any stored
        ///     dot within `radius &lt;= cellSize` Euclidean distance.
        /// </summary>
        private sealed class DotPositionIndex
        {
            readonly double _cellSize;
            /// <summary>
            /// Cells are keyed by floor(coordinate / cellSize) per axis, so with a DTol of 0.01 the
            /// point (0.025, -0.001, 0) lands in cell (2, -1, 0). A zero cell size would divide by
            /// zero and turn every key into an infinity cast to long.
            /// </summary>
            readonly Dictionary<(long, long, long), List<Point3d>> _cells = new Dictionary<(long, long, long), List<Point3d>>();

            public DotPositionIndex(double cellSize)
            {
                _cellSize = cellSize;
            }

            (long, long, long) CellOf(Point3d p) =>
                    ((long)Math.Floor(p.X / _cellSize),
                     (long)Math.Floor(p.Y / _cellSize),
                     (long)Math.Floor(p.Z / _cellSize));

            public void Add(Point3d p)
            {
                var key = CellOf(p);

                if (!_cells.TryGetValue(key, out var bucket))
                    _cells[key] = bucket = new List<Point3d>();

                bucket.Add(p);
            }

            /// <summary>True if any stored dot is strictly within <paramref name="radius"/> of p.</summary>
            public bool AnyWithin(Point3d p, double radius)
            {
                // Only the 3×3×3 block of cells around the query point is scanned. Any stored
                // point within one cell size lies in that block, so a radius larger than the cell
                // size can miss dots; every caller here passes DTol, which is also the cell size.
                var (cx, cy, cz) = CellOf(p);

                for (long dx = -1; dx <= 1; dx++)
                for (long dy = -1; dy <= 1; dy++)
                for (long dz = -1; dz <= 1; dz++)
                {
                    if (!_cells.TryGetValue((cx + dx, cy + dy, cz + dz), out var bucket)) continue;

                    foreach (var q in bucket)
                        if (p.DistanceTo(q) < radius) return true;
                }

                return false;
            }
        }
    }
}
