/*
 * Measures how well neighbouring Rhino surfaces meet along their edges and stores each result as
 * an evaluation dot on a shared view model. GetEdgeDeviations gets object ids from the caller or a
 * selection prompt and splits every object into single-face Breps tagged with their source id. It
 * then either compares one face with every other non-hidden surface-like object, or walks a list
 * sorted by boundary length and compares each face with the faces after it. AnalyseSingleSurface
 * keeps a queue of edge curves and splits them where an overlap with a neighbouring edge starts or
 * ends. For each matched stretch, Deviations samples the gap distance, the angle between normals
 * and the curvature difference across the edge. Tolerances and sample counts come from the
 * settings profile, and pressing Escape ends evaluation early.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using Rhino;
using Rhino.Commands;
using Rhino.DocObjects;
using Rhino.Geometry;
using Rhino.Geometry.Collections;
using Rhino.Geometry.Intersect;
using Rhino.Input;
using Rhino.Input.Custom;
using Rhino.UI;

namespace Commands.Commands
{
    /// <summary>
    /// Dots created during evaluation are appended to Model.EvaluationDots. That same collection is
    /// read to skip edges already evaluated, so results build up across calls.
    /// </summary>
    class EdgeDeviations
    {
        /// <summary>
        /// Supplies DTol (point and overlap-length tolerance), DMax (overlap tolerance for curve
        /// intersection) and Samples (spans per edge). Deviations reads its kink settings from
        /// Model.CurrentProfile instead.
        /// </summary>
        private EvaluationSettingsProfile CurrentProfile { get; }
        public GlobalEdgeContinuityViewModel Model { get; }

        public EdgeDeviations(GlobalEdgeContinuityViewModel model,
            EvaluationSettingsProfile currentProfile)
        {
            Model = model;
            CurrentProfile = currentProfile;
        }


        /// <summary>
        /// An empty tempGuids prompts the user, and a non-empty one is used as given. guids returns
        /// the evaluated ids. In the single-face case it also receives the source id of every
        /// surface on every dot in the model, duplicates included, and autoAddedGuids lists the
        /// surrounding objects taken in as candidates.
        /// </summary>
        public void GetEdgeDeviations(RhinoDoc mydoc, List<System.Guid> tempGuids,
            out List<System.Guid> guids,
            out List<System.Guid> autoAddedGuids)
        {
            autoAddedGuids = new List<System.Guid>();
            var doc = mydoc;

            List<System.Guid> ids;
            if (tempGuids.Count == 0)
                ids = GetGuids();
            else
                ids = tempGuids;

            List<Brep> surfaces;
            GetSurfaces(doc, ids, out surfaces);

            // guids is the same list object as ids, and as tempGuids when that was passed, so ids
            // added below also appear in the caller's list.
            guids = ids;

            // Running dot count. It is passed in as the first dot id and progress value, and each
            // pass's result replaces it.
            int nSurfacesEvaluated = 0;

            if (tempGuids.Count != 1)
            {
                // The meter range is twice the face count. AnalyseSingleSurface advances it by one
                // for each dot it keeps.
                Rhino.UI.StatusBar.ShowProgressMeter(0, surfaces.Count * 2, "Edge Pairs Evaluated: ", true, true);
            }

            // With one surface there is nothing to pair it with inside the selection, so every
            // other visible surface, polysurface, extrusion or SubD in the document becomes a candidate.
            if (surfaces.Count == 1)
            {
                List<Brep> tempBreps;
                List<System.Guid> tempIds;
                // The selected object's own id is excluded, so its faces are never compared with
                // each other here.
                GetSurroundingSurfaces(guids[0], doc, out tempBreps, out tempIds);
                autoAddedGuids = tempIds;

                Brep currentSurface = surfaces[0];

                int numberOfSurfacesEvaluated;
                // The Escape result and the returned count are not used in this branch.
                AnalyseSingleSurface(doc, currentSurface, tempBreps, nSurfacesEvaluated, out numberOfSurfacesEvaluated);

                // Covers every dot in the model, including those from earlier runs, and adds the
                // source id stored on each of its surfaces.
                foreach (EvalDot dot in Model.EvaluationDots)
                {
                    foreach (var surface in dot.Surfaces)
                    {
                        Guid g = Guid.Parse(surface.GetUserString("objectId"));
                        guids.Add(g);
                    }
                }
            }

            else
            {
                // Ascending by total edge length, so each pass starts from the face with the
                // shortest boundary still in the list.
                var orderedBreps = ConvertAndSort(surfaces);

                // Each face is compared only with the faces still in the list, so each pair is
                // examined once, from the side with the shorter boundary. The last face only ever
                // serves as a candidate. For example, perimeters 8, 12 and 20 give 8 against {12,
                // 20}, then 12 against {20}.
                while (orderedBreps.Count > 1)
                {
                    var currentSurface = orderedBreps[0];
                    orderedBreps.RemoveAt(0);

                    bool success = false;
                    int idx;
                    success = AnalyseSingleSurface(doc, currentSurface, orderedBreps, nSurfacesEvaluated, out idx);
                    if (!success)
                    {
                        // False means Escape was pressed, so the remaining faces are left
                        // unevaluated.
                        break;
                    }
                    nSurfacesEvaluated = idx;
                }
            }
            // Runs on every path, even when the meter was not shown.
            Rhino.UI.StatusBar.HideProgressMeter();
        }

        /// <summary>
        /// Returns a new list ordered by the summed length of each Brep's edges. OrderBy is stable,
        /// so equal perimeters keep their input order, and the input list itself is not reordered.
        /// </summary>
        internal List<Brep> ConvertAndSort(List<Brep> breps)
        {
            var surfaces = new List<Brep>();
            var measurements = new List<double>();

            foreach (Brep brep in breps)
            {
                surfaces.Add(brep);
            }

            measurements = new List<double>();

            var dottedsurfaces = surfaces.OrderBy(b => b.Edges.Sum(edge => edge.GetLength())).ToList();

            var orderedSurfaces = dottedsurfaces;

            return orderedSurfaces;
        }

        /// <summary>
        /// Produces one single-face Brep per face of each id, tagged with "objectId" set to the
        /// source id so dots can be traced back to objects. Ids not found in the document, and
        /// geometry that cannot become a Brep, are skipped without notice. For example, one box
        /// polysurface yields six entries.
        /// </summary>
        internal void GetSurfaces(RhinoDoc mydoc, List<System.Guid> guids, out List<Brep> surfaces)
        {
            var doc = mydoc;
            List<Brep> surfaceList = new List<Brep>();

            for (int i = 0; i < guids.Count; i++)
                  {
                var obj = doc.Objects.FindId(guids[i]);
                  
                    if (obj == null) continue;


                    // Handle SubD → convert to Brep
                    Brep brep;
                    SubD subd = obj.Geometry as SubD;
                    if (subd != null)
                    {
                        // SubD objects are converted with packed faces before being split into
                        // faces.
                        SubDToBrepOptions options = SubDToBrepOptions.DefaultPacked;
                        brep = subd.ToBrep(options);
                    }
                    else
                    {
                        brep = Brep.TryConvertBrep(obj.Geometry);
                    }

                    if (brep == null) continue;

                var brepFaces = brep.Faces;

                Brep newbrep = new Brep();

                // Extract all faces as separate Breps
                foreach (var face in brepFaces)
                {
                    // Copies the face without its render meshes; each copy is a separate Brep with
                    // exactly one face.
                    newbrep = face.DuplicateFace(false);
                    newbrep.SetUserString("objectId", guids[i].ToString());
                    surfaceList.Add(newbrep);
                }
            }

            surfaces = surfaceList;
        }

        /// <summary>
        /// Prompts for one or more surface objects. Cancel returns an empty list. Enter with
        /// nothing selected sets Model.ShowDialogWithoutData and then reads the selection. Any
        /// other result shows the prompt again.
        /// </summary>
        internal List<System.Guid> GetGuids()
        {
            List<System.Guid> guids = new List<System.Guid>();

            GetObject go = new GetObject();
            go.GeometryFilter = ObjectType.Surface;
            go.SetCommandPrompt(Localization.LocalizeString("Select (poly)surfaces to evaluate", 2814));
            go.AcceptNothing(true);

                ObjRef[] objrefs;
            while (true)
            {
                // A minimum of 1 and a maximum of 0, which means no upper limit.
                GetResult res = go.GetMultiple(1, 0);

                if (res == GetResult.Nothing)
                {
                    Model.ShowDialogWithoutData = true;
                    break;
                }
                if (res == GetResult.Cancel)
                {
                    return guids;
                }
                if (res == GetResult.Object)
                {
                    break;
                }
            }

            objrefs = go.Objects();

            guids.AddRange(objrefs.Select(obj => obj.ObjectId));

            return guids;
        }

        /// <summary>
        /// Collects the faces of every normal or locked surface, polysurface, extrusion or SubD
        /// except startsurface, leaving out hidden and reference objects. Each id goes into
        /// autoAddedIds before conversion, so an object whose geometry cannot become a Brep is
        /// still listed but adds no faces.
        /// </summary>
        internal void GetSurroundingSurfaces(System.Guid startsurface, RhinoDoc doc, out List<Brep> breps, out List<Guid> autoAddedIds)
        {
            List<Brep> surfaceList = new List<Brep>();
            ObjectEnumeratorSettings settings = new ObjectEnumeratorSettings();
            settings.IncludeLights = false;
            settings.IncludeGrips = false;
            settings.NormalObjects = true;
            settings.LockedObjects = true;
            settings.HiddenObjects = false;
            settings.ReferenceObjects = false; 
            
            var objs = doc.Objects.GetObjectList(settings);
            List<Guid> tempIds = new List<Guid>();

            foreach (var obj in objs)
            {
                if (obj.ObjectType == ObjectType.Surface || obj.ObjectType == ObjectType.SubD ||
                    obj.ObjectType == ObjectType.Brep || obj.ObjectType == ObjectType.Extrusion)
                {
                    if (obj.Id != startsurface)
                    {
                        tempIds.Add(obj.Id);
                        // Handle SubD → convert to Brep
                        Brep brep;
                        SubD subd = obj.Geometry as SubD;
                        if (subd != null)
                        {
                            SubDToBrepOptions options = SubDToBrepOptions.DefaultPacked;
                            brep = subd.ToBrep(options);
                        }
                        else
                        {
                            brep = Brep.TryConvertBrep(obj.Geometry);
                        }

                        if (brep == null) continue;

                        var brepFaces = brep.Faces;

                        Brep newbrep = new Brep();

                        // Extract all faces as separate Breps
                        foreach (var face in brepFaces)
                        {
                            newbrep = face.DuplicateFace(false);
                            newbrep.SetUserString("objectId", obj.Id.ToString());
                            surfaceList.Add(newbrep);
                        }
                    }
                }
            }

            autoAddedIds = tempIds;
            breps = surfaceList;
        }

        /// <summary>
        /// Straight-line distance; for example, (0,0,0) and (3,4,0) give 5.
        /// </summary>
        internal double GetDistance(Point3d Point1, Point3d Point2)
        {
            double dist = 0;

            var sub = Vector3d.Subtract(new Vector3d(Point1), new Vector3d(Point2));
            dist = sub.Length;

            return dist;

        }

        /// <summary>
        /// Works through the edges of testSurface against surfacesToTest and adds one dot for each
        /// matched edge stretch. index is the id of the first new dot, and i returns index plus the
        /// number of dots kept. The method returns false only when Escape interrupts it; unmatched
        /// edges are skipped quietly.
        /// </summary>
        internal bool AnalyseSingleSurface(RhinoDoc mydoc, Brep testSurface, List<Brep> surfacesToTest, int index, out int i)
        {
            var doc = mydoc;
            var DotList = new List<EvalDot>();

            var currentSurface = testSurface;
            double modelTol = doc.ModelAbsoluteTolerance;
            i = index;

            var edges = currentSurface.Edges;
            var qu = new List<Curve>();
            // The edges become NURBS curves in a work queue, and split pieces are pushed back onto
            // its front.
            qu.AddRange(edges.Select(edge => edge.ToNurbsCurve()));

            bool Continue = true;
            EventHandler escapeHandler = (sender, e) => Continue = false;
            // Removing before adding prevents a double subscription. The handler is removed again
            // on both exit paths.
            RhinoApp.EscapeKeyPressed -= escapeHandler;
            RhinoApp.EscapeKeyPressed += escapeHandler;
          
            while (qu.Count > 0 )
            {
                // Lets Rhino process pending UI events so an Escape press reaches the handler
                // between edges.
                RhinoApp.Wait();
                if (!Continue)
                {
                    RhinoApp.EscapeKeyPressed -= escapeHandler;

                    return false;
                }
                var currentEdge = qu[0];
                qu.RemoveAt(0);

                // An existing dot within DTol of this edge's midpoint means the stretch was
                // already evaluated, typically from the neighbouring face. Skipping it keeps a
                // pair from getting two dots.
                bool isBlocked = Model.EvaluationDots.Any(existingDot =>
                    existingDot.Position.DistanceTo(currentEdge.PointAtMid) < CurrentProfile.DTol);

                if (isBlocked) continue;
                   
                if (currentEdge == null) continue;

                double length = currentEdge.GetLength();
                // Pieces shorter than the model tolerance are dropped, which also stops repeated
                // splitting near the edge ends.
                if (length < modelTol) continue;

                var currentEdgeMidpt = currentEdge.PointAtMid;

                // With no candidates, every queued edge is skipped and the method returns true
                // without adding any dots.
                if (surfacesToTest.Count == 0) continue;

                Brep closestSrf;
                Point3d closestPointOnSrf;
                bool success;

                // Picks the candidate whose nearest edge lies closest to the midpoint; the
                // returned flag is not examined.
                success = FindClosestSrf(currentEdgeMidpt, surfacesToTest, out closestSrf, out closestPointOnSrf);

                var edgestart = currentEdge.PointAtStart;
                var edgeend = currentEdge.PointAtEnd;

                Point3d Bleft, Bleft2, Bright, Bright2;
                int edgeIndex;
                Curve TestCurve;

                // In this output order, Bleft and Bleft2 receive the overlap ends on currentEdge,
                // which is intersection curve B. Bright and Bright2 receive the ends on the
                // neighbour edge, which is curve A.
                AnalyzeOverlaps(closestSrf, currentEdge, out Bleft, out Bleft2, out Bright, out Bright2, out edgeIndex, out TestCurve);

                // No edge of the neighbour overlaps long enough, so nothing is recorded for this
                // stretch.
                if (TestCurve == null) continue;

                var edgepts = new List<Point3d>();
                double t;
                currentEdge.ClosestPoint(Bleft, out t);
                Point3d newPointLeft = currentEdge.PointAt(t);

                currentEdge.ClosestPoint(Bleft2, out t);
                Point3d newPointLeft2 = currentEdge.PointAt(t);

                // An overlap end counts as interior only when its projection onto the edge lies
                // farther than DTol from both endpoints.
                if (GetDistance(newPointLeft, edgestart) > CurrentProfile.DTol && GetDistance(newPointLeft, edgeend) > CurrentProfile.DTol)
                    edgepts.Add(Bleft);
                if (GetDistance(newPointLeft2, edgestart) > CurrentProfile.DTol && GetDistance(newPointLeft2, edgeend) > CurrentProfile.DTol)
                    edgepts.Add(Bleft2);

                // Splits at the first interior end and puts both pieces at the queue front, with
                // the later piece first; each piece is then evaluated on its own. For example, an
                // edge over 0..10 that overlaps only 0..6 splits at 6.
                if (edgepts.Count > 0)
                {
                    currentEdge.ClosestPoint(edgepts[0], out double param);
                    var crvs = currentEdge.Split(param);

                    foreach (Curve crv in crvs)
                        qu.Insert(0, crv);
                    continue;
                }

                var edgepts2 = new List<Point3d>();

                currentEdge.ClosestPoint(Bright, out double parameter);
                Point3d newPointRight = currentEdge.PointAt(parameter);

                currentEdge.ClosestPoint(Bright2, out double parameter2);
                Point3d newPointRight2 = currentEdge.PointAt(parameter2);

                if (GetDistance(newPointRight, edgestart) > CurrentProfile.DTol && GetDistance(newPointRight, edgeend) > CurrentProfile.DTol)
                    edgepts2.Add(Bright);
                if (GetDistance(newPointRight2, edgestart) > CurrentProfile.DTol && GetDistance(newPointRight2, edgeend) > CurrentProfile.DTol)
                    edgepts2.Add(Bright2);

                // The neighbour-side overlap ends get the same test against currentEdge. If one is
                // interior, the loop moves to the next queued edge without making a dot.
                if (edgepts2.Count > 0)
                {
                    TestCurve.ClosestPoint(edgepts2[0], out double parameter3);
                    TestCurve.Split(parameter3);
                    continue;
                }


                else
                {
                    // The dot id is the running count i, which advances only for dots that are
                    // kept.
                    var dot = new EvalDot(Model, currentEdgeMidpt, i);
                    dot.Position = currentEdge.PointAtMid;
                    List<Point3d> pts;
                    List<double> distances;
                    List<double> angles;
                    List<double> absolutes;
                    List<double> relatives;
                    List<Vector3d> normals;
                    bool hasKink;

                    // The returned flag is not checked; the output lists are stored on the dot as
                    // they come.
                    success = Deviations(currentSurface, closestSrf, currentEdge, TestCurve,
                        out pts, out distances, out angles, out absolutes, out relatives, out normals, out hasKink);

                    dot.Edges.Add(currentEdge);
                    dot.Edges.Add(TestCurve);
                    dot.Dists = distances;
                    dot.Angles = angles;
                    dot.Abs = absolutes;
                    dot.Rels = relatives;
                    dot.EvalPoints = pts;
                    dot.Normals = normals;
                    dot.hasKink = hasKink;

                    // Both calls come after all the sample lists are assigned.
                    dot.CalculateMinMaxDeviations();
                    dot.CalculateMinMaxPoints();

                    // Only the success of this gap measurement, with a sampling tolerance of 0.01,
                    // decides whether the dot is kept; its distance outputs are not used.
                    bool success2 = Curve.GetDistancesBetweenCurves(currentEdge, TestCurve, 0.01, out double max, out double min, out double mean, out double deviation, out double immax, out double immin);

                    if (success2 == true)
                    {
                        // Both faces are tagged with the dot id as key and value, so a face can be
                        // matched to every dot it belongs to.
                        var idnum = dot.id.ToString();
                        closestSrf.SetUserString(idnum, idnum);
                        dot.Surfaces.Add(closestSrf);

                        currentSurface.SetUserString(idnum, idnum);
                        dot.Surfaces.Add(currentSurface);

                        // A dot that cannot produce a text dot is discarded, although both faces
                        // keep the id tag.
                        if (!dot.TryMakeTextDot(out TextDot textdot))
                        {
                            continue;
                        }
                        Model.EvaluationDots.Add(dot);
                        // i advances for each kept dot and drives the progress meter.
                        i = i+1;
                        StatusBar.UpdateProgressMeter(i, true);
                    }
                }
            }

            RhinoApp.EscapeKeyPressed -= escapeHandler;

            return true;
        }

        /// <summary>
        /// Finds the edge of testsrf that overlaps curveToMatch, trying edges in order of their
        /// distance from curveToMatch's start point. The first edge whose merged overlap spans at
        /// least DTol in its own parameters becomes testCurve. Otherwise testCurve stays null and
        /// edgeIndex stays -1, and if no overlap is found at all, every point stays Unset.
        /// </summary>
        private void AnalyzeOverlaps(Brep testsrf, Curve curveToMatch, out Point3d pB, out Point3d pB2, out Point3d pA, out Point3d pA2, out int edgeIndex, out Curve testCurve)
        {
            Interval overlapA = new Interval(0,0), overlapB = new Interval(0, 0);
            double tol1 = CurrentProfile.DMax;
            pB = Point3d.Unset;
            pB2 = Point3d.Unset;
            pA = Point3d.Unset;
            pA2 = Point3d.Unset;
            edgeIndex = -1;
            testCurve = null;

            BrepEdgeList edges = testsrf.Edges;
            var sortedEdges = edges.OrderBy(edge =>
                    {
                        Curve crv = edge;
                        Point3d endPt = curveToMatch.PointAtStart;
                        double t;
                        crv.ClosestPoint(endPt, out t);
                        Point3d closestPt = crv.PointAt(t);
                        return GetDistance(endPt, closestPt);
                    })
                    .ToList();

            foreach (BrepEdge edge in sortedEdges)
            {
                Curve currentCrv = edge;
                // Curve A is the neighbour edge and curve B the edge being matched. DTol is the
                // intersection tolerance and DMax the overlap tolerance.
                CurveIntersections intersections = Intersection.CurveCurve(currentCrv, curveToMatch, CurrentProfile.DTol, tol1);

                bool hasOverlaps = false;
                double maxT0 = double.MaxValue, maxT1 = double.MinValue;
                double minT0 = double.MaxValue, minT1 = double.MinValue;

                Point3d p1 = Point3d.Unset, p2 = Point3d.Unset, p3 = Point3d.Unset, p4 = Point3d.Unset;

                for (int i = 0; i < intersections.Count; i++)
                {
                    IntersectionEvent ev = intersections[i];
                    if (ev.IsOverlap)
                    {
                        Interval ca = ev.OverlapA;
                        Interval cb = ev.OverlapB;

                        // Over all overlap events on this edge, maxT0 keeps the lowest start
                        // parameter and maxT1 the highest end parameter on the neighbour edge,
                        // along with the matching points on both curves. Several overlap pieces
                        // therefore merge into one span; for example, 0.2..0.4 and 0.5..0.9 give
                        // 0.2..0.9.
                        if (ca.T0 < maxT0)
                        {
                            maxT0 = ca.T0;
                            p1 = ev.PointA;
                            p3 = ev.PointB;
                        }
                        if (ca.T1 > maxT1)
                        {
                            maxT1 = ca.T1;
                            p2 = ev.PointA2;
                            p4 = ev.PointB2;
                        }
                        hasOverlaps = true;
                    }
                }

                if (hasOverlaps == true)
                {
                    overlapA = new Interval(maxT0, maxT1);
                    overlapB = new Interval(minT0, minT1);

                    pA = p1;
                    pA2 = p2;

                    pB = p3;
                    pB2 = p4;

                    // This length is measured in the neighbour edge's parameter units.
                    if (overlapA.Length < CurrentProfile.DTol)
                    {
                        testCurve = null;
                    }
                    else
                    {
                        // Speichert die aktuelle Kurve
                        testCurve = currentCrv;
                        edgeIndex = edge.EdgeIndex;
                    }
                   
                    if (testCurve != null)
                        break;
                }


            }

        }

        /// <summary>
        /// Samples SurfaceEdgeA and pairs each sample with the closest point on SurfaceEdgeB. For
        /// each sample it records the gap, the normal angle in degrees and two curvature deviations
        /// across the edge, and it always returns true. Relatives and absolutes gain entries only
        /// where ComputeCurvatureRadiusRatio succeeds, and normals only where surface A's normal is
        /// valid, so those lists can be shorter than pts.
        /// </summary>
        private bool Deviations(Brep SurfaceA, Brep SurfaceB, Curve SurfaceEdgeA, Curve SurfaceEdgeB, out List<Point3d> pts, out List<double> distances, out List<double> angles, out List<double> absolutes, out List<double> relatives, out List<Vector3d> normals, out bool hasKink)
        {
            // === SAMPLING ===
            bool success;
            double edgeparB;
           
            var startptA = SurfaceEdgeA.PointAtStart;
            success = SurfaceEdgeB.ClosestPoint(startptA, out edgeparB);
            var pt = SurfaceEdgeB.PointAt(edgeparB);

            success = GetEdgeTangents(SurfaceEdgeA, SurfaceEdgeB, out var pts_A, out var pts_B, out var tans_A, out var tans_B);

            var distanceList = new List<double>();
            var normalsList = new List<Vector3d>();
            var angleList = new List<double>();
            var relativeList = new List<double>();
            var absoluteList = new List<double>();
            
            bool kinkPresent = false;

            // These live outside the loop and are passed by ref, so each sample starts from the
            // previous sample's values.
            double curvatureRatio = 0.0;
            double angleDiff = 0.0;

            for (int i = 0; i < pts_A.Count; i++)
            {
                double dist = GetDistance(pts_A[i], pts_B[i]);
                distanceList.Add(dist);

                bool success2;
                // These Breps hold a single face, so Faces[0] is the whole surface. A normal at a
                // singular point is treated as missing.
                success2 = SurfaceA.Faces[0].ClosestPoint(pts_A[i], out double uA, out double vA);

                Vector3d normA = Vector3d.Unset;
                SurfaceCurvature curvatureA = null;

                if (success2)
                {
                    curvatureA = SurfaceA.Faces[0].CurvatureAt(uA, vA);
                    if (curvatureA != null && !SurfaceA.Faces[0].IsAtSingularity(uA, vA, false))
                    {
                        normA = curvatureA.Normal;
                        normalsList.Add(normA = curvatureA.Normal);
                    }
                }

                // Surface B is also projected from pts_A[i], not from the matching point on edge
                // B.
                success2 = SurfaceB.Faces[0].ClosestPoint(pts_A[i], out double uB, out double vB);

                SurfaceCurvature curvatureB = null;
                Vector3d normB = Vector3d.Unset;

                if (success2)
                {
                    curvatureB = SurfaceB.Faces[0].CurvatureAt(uB, vB);
                    if (curvatureB != null && !SurfaceB.Faces[0].IsAtSingularity(uB, vB, false))
                        normB = curvatureB.Normal;
                }

                // A missing normal on either side records 0 for the angle, the relative deviation
                // and the absolute deviation.
                if (normA == Vector3d.Unset || normB == Vector3d.Unset)
                {
                    angleList.Add(0);
                    relativeList.Add(0);
                    absoluteList.Add(0);
                    continue;
                }

                double angle = Vector3d.VectorAngle(normA, normB);
                angle = Math.Abs(angle);
                // VectorAngle returns 0..π. Flipping one normal when the angle is past 90° makes
                // the result independent of normal orientation, keeping it within 0..90 degrees;
                // for example, 170° becomes 10°.
                if (angle > (Math.PI / 2))
                    angle = Vector3d.VectorAngle(-normA, normB);

                angle = RhinoMath.ToDegrees(angle);
                angleList.Add(angle);

                // The kink thresholds are ATol as the angle and 1 - CRTol as the ratio. The zero
                // tolerance is the curvature of a circle of radius FlatRadius; for example, a
                // FlatRadius of 1000 gives 0.001.
                var kinkCheck = new CurveKinkDefinition(Model.CurrentProfile.ATol, 1 - Model.CurrentProfile.CRTol, true, true);
                kinkCheck.CurvatureKinkZeroTolerance = 1 / Model.CurrentProfile.FlatRadius;


                var tan = tans_A[i];

                // tan × N lies in surface A's tangent plane, pointing across the edge, and N ×
                // that gives the edge tangent projected into the plane. Used as the section plane
                // normal, it cuts both surfaces across the seam, so their sectional curvatures
                // compare the bending on each side.
                Vector3d crossprod = Vector3d.CrossProduct(tan, normA);
                crossprod.Unitize();

                Vector3d crossprod2 = Vector3d.CrossProduct(normA, crossprod);
                crossprod2.Unitize();

                var crvtanA = GetSectionalCurvature(SurfaceA.Faces[0], pts_A[i], crossprod2);
                var crvtanB = GetSectionalCurvature(SurfaceB.Faces[0], pts_A[i], crossprod2);

                bool isKink = kinkCheck.IsCurvatureKink(crvtanA, crvtanB);

                if (kinkCheck.ComputeCurvatureRadiusRatio(crvtanA, crvtanB, ref curvatureRatio, ref angleDiff))
                {
                    // A direction difference above the kink angle forces the ratio to 0, which
                    // means a relative deviation of 1.
                    if (RhinoMath.IsValidDouble(angleDiff) && angleDiff > kinkCheck.KinkAngleDegrees)
                    {
                        curvatureRatio = 0.0;
                    }
                    else if (curvatureRatio == 0.0 & isKink == true)
                    {
                        double len1 = crvtanA.Length;
                        double len2 = crvtanB.Length;
                        if (Math.Min(len1, len2) > 0.0)
                        {
                            curvatureRatio = Math.Min(len1, len2) / Math.Max(len1, len2);
                        }
                    }

                    var relativeDeviation = 1 - curvatureRatio;

                    relativeList.Add(relativeDeviation);

                    // The length of the difference of the curvature vectors; for example,
                    // (0,0,0.1) and (0,0,0.04) give 0.06.
                    double absoluteDeviation = (crvtanA - crvtanB).Length;
                    absoluteList.Add(absoluteDeviation);

                    kinkPresent = kinkPresent || isKink;
                }
            }

            hasKink = kinkPresent;
            normals = normalsList;
            absolutes = absoluteList;
            angles = angleList;
            relatives = relativeList;
            pts = pts_A;
            distances = distanceList;
            return true;
        }

        /// <summary>
        /// For each candidate, measures the distance from fromPoint to the nearest point on any of
        /// its edges; a candidate without edges scores 1e300. The smallest distance wins, with the
        /// first candidate taking ties. The list must be non-empty, since Min throws on an empty
        /// list.
        /// </summary>
        private bool FindClosestSrf(Point3d fromPoint, List<Brep> surfaces, out Brep closestSrf, out Point3d closestPt)
        {
            List<double> distanceList = new List<double>();
            List<Point3d> pointList = new List<Point3d>();

            foreach (Brep actsrf in surfaces)
            {
                Point3d closestPtOnCurrentSurface = actsrf.ClosestPoint(fromPoint);
                double shortestDistance = 1e300;
                double distance;

                BrepEdgeList eList = actsrf.Edges;
                foreach (BrepEdge edge in eList)
                {
                    edge.ClosestPoint(fromPoint, out double tempParam);
                    Point3d pointOnEdge = edge.PointAt(tempParam);

                    distance = GetDistance(fromPoint, pointOnEdge);
                    if (distance < shortestDistance)
                    {
                        shortestDistance = distance;
                        closestPtOnCurrentSurface = pointOnEdge;
                    }
                }

                pointList.Add(closestPtOnCurrentSurface);
                distanceList.Add(shortestDistance);
            }
            int indexOfClosestSrf = distanceList.IndexOf(distanceList.Min());
            closestSrf = surfaces[indexOfClosestSrf];
            closestPt = pointList[indexOfClosestSrf];
            return true;
        }

        private bool GetEdgeTangents(Curve curveA, Curve curveB, out List<Point3d> pts_A, out List<Point3d> pts_B, out List<Vector3d> tans_A, out List<Vector3d> tans_B)
        {
            // Divides curveA into Samples spans with the ends included, which gives Samples + 1
            // points on an open curve, each with its unit tangent. pts_B receives the closest
            // point on curveB for each sample and skips samples where ClosestPoint fails. The
            // method always returns true.
            double[] curvepar_A = curveA.DivideByCount(CurrentProfile.Samples, true);
            var pointsA = new List<Point3d>();
            var tangentsA = new List<Vector3d>();

            foreach (var par in curvepar_A)
            {
                var pt = curveA.PointAt(par);
                pointsA.Add(pt);
                var tansA = curveA.TangentAt(par);
                tangentsA.Add(tansA);

            }
            var pointsB = new List<Point3d>();
            var tangentsB = new List<Vector3d>();

            foreach (Point3d point in pointsA)
            {
                bool success = curveB.ClosestPoint(point, out double para);
                if (!success) continue;

                Point3d pt = curveB.PointAt(para);
                pointsB.Add(pt);

                var tan = curveB.TangentAt(para);
                tangentsB.Add(tan);
            }

            pts_A = pointsA;
            pts_B = pointsB;
            tans_A = tangentsA;
            tans_B = tangentsB;
            return true;
        }

        /// <summary>
        /// Projects pt onto surf and evaluates the first and second partial derivatives there, in
        /// the order Su, Sv, Suu, Suv, Svv. It returns the curvature vector of the section cut by
        /// the plane whose normal is secPlane, or Unset when either evaluation fails.
        /// </summary>
        internal static Vector3d GetSectionalCurvature(Surface surf, Point3d pt, Vector3d secPlane)
        {
            surf.ClosestPoint(pt, out double u, out double v);
            bool success;
            success = surf.Evaluate(u, v, 2, out var pos, out var ders);


            var der1 = ders[0];
            var der2 = ders[1];

            var ders10 = ders[2];
            var ders11 = ders[3];
            var ders20 = ders[4];

            if (!success) return Vector3d.Unset;

            var k = Vector3d.Zero;
            success = RhinoMath.EvaluateSectionalCurvature(der1, der2, ders10, ders11, ders20, secPlane, ref k) ;

            if (!success) return Vector3d.Unset;

            return k;
        }

    }
}
