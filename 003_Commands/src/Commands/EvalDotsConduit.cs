/*
 * Draws edge continuity results for one document in the Rhino viewports: needle graphs along
 * evaluated edges after objects are drawn, colored edge wires in the foreground, and sample and
 * maximum labels for the current dot in the overlay. Every pass reads shared state from the view
 * model (EvaluationDots, CurrentDotIndex and CurrentProfile), so editing the profile or the dot
 * list changes the next redraw without any call into this class. Before drawing, each pass checks
 * that the frame belongs to the model's document, that dots exist and that the profile shows the
 * conduit. Drawing runs inside try blocks whose errors are printed only under a debugger.
 */
using Eto.Drawing;
using Rhino;
using Rhino.Display;
using Rhino.DocObjects;
using Rhino.Geometry;
using Rhino.UI;
using System;
using System.Collections.Generic;
using System.Linq;

namespace Commands.Commands
{
    internal class EvalDotsConduit : DisplayConduit
    {
        RhinoDoc Doc { get; }
        public GlobalEdgeContinuityViewModel Model { get; }
        /// <summary>
        /// Reassigned for each dot in DrawForeground from the profile's level colors, just before
        /// DrawWires uses it.
        /// </summary>
        System.Drawing.Color Color { get; set; } = System.Drawing.Color.AliceBlue;

        /// <summary>
        /// Colors the overlay's leader lines and sample labels; nothing in this class changes it.
        /// </summary>
        System.Drawing.Color MyColor { get; set; } = System.Drawing.Color.AliceBlue;

        /// <summary>
        /// Fill colors for the overlay's maximum label, chosen by whether the maximum exceeds the
        /// tolerance; PassColor also colors graph needles within tolerance.
        /// </summary>
        System.Drawing.Color warningColor = System.Drawing.Color.FromArgb(230, 0, 0);
        System.Drawing.Color PassColor = System.Drawing.Color.FromArgb(76, 160, 50);
        public EvalDotsConduit(RhinoDoc doc, GlobalEdgeContinuityViewModel model)
        {
            Doc = doc;
            Model = model;
        }

        /// <summary>
        /// A dot is hidden as soon as any of its surfaces carries an "objectId" user string naming
        /// a document object that exists and isn't visible. Surfaces without that string, or whose
        /// id finds no object, don't change the result, so a dot with no tagged surfaces stays
        /// visible. A string that isn't a valid GUID makes Guid.Parse throw.
        /// </summary>
        internal bool shouldBeVisible(EvalDot dot)
        {
            bool shouldBeVisible = true;
            foreach (Brep brep in dot.Surfaces)
            {
                string guidstring = brep.GetUserString("objectId");
                if (guidstring == null) continue;
                System.Guid guid = System.Guid.Parse(guidstring);
                var obj = Doc.Objects.FindId(guid);
                if (obj != null && obj.Visible == false)
                {
                    shouldBeVisible = false;
                    break;
                }
            }
            return shouldBeVisible;
        }

        internal void DrawGraphs(DrawEventArgs e)
        {
            // Conduits receive draw events from every open document; comparing runtime serial
            // numbers keeps this model's results out of other documents' viewports.
            if (e.RhinoDoc.RuntimeSerialNumber != this.Model.Doc.RuntimeSerialNumber)
                return;
            if (Model.EvaluationDots.Count == 0)
                return;
            if (!Model.CurrentProfile.ConduitVisible)
                return;
            // Each mode tests its list before its loop fills it, so the G0 and G1 needle divisors
            // equal DTol and ATol.
            var maxdist = Model.CurrentProfile.DTol;
            var maxdists = new List<double>();
            var maxangle = Model.CurrentProfile.ATol;
            var maxangles = new List<double>();
            var maxre = Model.CurrentProfile.CRTol;
            var maxrels = new List<double>();

            //G0
            if (Model.CurrentProfile.DotMode == ContinuityType.G0)
            {
                if (maxdists.Count > 0)
                    maxdist = maxdists.Max();
                foreach (var dot in Model.EvaluationDots)
                {
                    if (!shouldBeVisible(dot))
                        continue;
                    if (dot.MaxDist <= Model.CurrentProfile.DMax)
                        maxdists.Add(dot.MaxDist);
                    if (ContinuityType.None == dot.Level && dot.MaxDist > Model.CurrentProfile.DTol)
                        maxdists.Add(dot.MaxDist);
                    bool currentDot = dot.id == Model.CurrentDotIndex;
                    bool lessThanTolerance = Math.Round(dot.MaxDist, 4) <= Model.CurrentProfile.DTol;
                    bool showGoodEdges = this.Model.CurrentProfile.ShowGoodEdges;
                    bool LevelIs0 = dot.Level == ContinuityType.None;
                    // Rounding to four decimals before the DMax test means a dot at 0.02004 with
                    // DMax 0.02 rounds to 0.0200 and is still drawn. Non-current dots within DTol
                    // are skipped, and with ShowGoodEdges off only level None dots remain; the
                    // current dot passes every filter except this DMax one.
                    if (Math.Round(dot.MaxDist, 4) > Model.CurrentProfile.DMax)
                        continue;
                    if (!currentDot && lessThanTolerance)
                        continue;
                    if (!currentDot && !showGoodEdges && !LevelIs0)
                        continue;

                    var startPoints = new List<Point3d>();
                    var endPoints = new List<Point3d>();
                    for (int i = 0; i < dot.EvalPoints.Count; i++)
                    {
                        // Samples past the end of Normals or Dists, or with an unset normal, are
                        // skipped and left out of the outline polylines, which then join the
                        // neighbouring samples.
                        if (dot.Normals.Count <= i || dot.Dists.Count <= i)
                            continue;
                        if (dot.Normals[i] == Vector3d.Unset)
                            continue;
                        var pt = dot.EvalPoints[i];
                        var v = Vector3d.Zero;
                        // The needle is the normal times GraphScale times dist/DTol, laid out from
                        // pt - v to pt + v so it is centered on the sample; with DTol 0.001,
                        // GraphScale 1 and a 0.002 gap, v is twice the normal.
                        if (dot.Dists[i] != 0)
                            v = dot.Normals[i] * Model.CurrentProfile.GraphScale / maxdist * dot.Dists[i];
                        var start = pt - v;
                        var end = pt + v;
                        startPoints.Add(start);
                        endPoints.Add(end);
                        // Zero-length needles still add their endpoints to the two polylines,
                        // which trace the needle tips on both sides, but draw no line.
                        if (new Line(pt, start).Length < 1e-8)
                            continue;
                        // Samples over DTol draw red; the rest use PassColor.
                        var color = dot.Dists[i] > Model.CurrentProfile.DTol ? System.Drawing.Color.Red : PassColor;
                        e.Display.DrawLine(start, end, color);
                    }
                    e.Display.DrawPolyline(startPoints, System.Drawing.Color.Blue, 1);
                    e.Display.DrawPolyline(endPoints, System.Drawing.Color.Blue, 1);
                }
            }

            // G1
            if (Model.CurrentProfile.DotMode == ContinuityType.G1)
            {
                if (maxangles.Count > 0)
                    maxangle = maxangles.Max();
                foreach (var dot in Model.EvaluationDots)
                {
                    if (!shouldBeVisible(dot))
                        continue;
                    if (ContinuityType.None == dot.Level && dot.MaxAngle > Model.CurrentProfile.ATol)
                        maxangles.Add(dot.MaxAngle);
                    bool currentDot = dot.id == Model.CurrentDotIndex;
                    bool lessThanTolerance = Math.Round(dot.MaxAngle, 3) <= Model.CurrentProfile.ATol && !Model.CurrentProfile.ShowFiltered;
                    bool tempShow = Model.CurrentProfile.ShowGoodEdges;
                    bool tempHigher = dot.Level == ContinuityType.G0;
                    bool tempLower = dot.Level == ContinuityType.None;
                    // Angles are rounded to three decimals before the AMax test. Dots within ATol
                    // are hidden unless ShowFiltered is on; with ShowGoodEdges off only level G0
                    // dots remain, and with it on level None dots are hidden. The current dot is
                    // exempt from all but the AMax test.
                    if (Math.Round(dot.MaxAngle, 3) > this.Model.CurrentProfile.AMax)
                        continue;
                    if (!currentDot && lessThanTolerance)
                        continue;
                    if (!currentDot && !tempShow && !tempHigher)
                        continue;
                    if (!currentDot && tempShow && tempLower)
                        continue;

                    var startPoints = new List<Point3d>();
                    var endPoints = new List<Point3d>();
                    for (int i = 0; i < dot.EvalPoints.Count; i++)
                    {
                        if (dot.Normals.Count <= i || dot.Angles.Count <= i)
                            continue;
                        if (dot.Normals[i] == Vector3d.Unset)
                            continue;
                        var pt = dot.EvalPoints[i];
                        var v = Vector3d.Zero;
                        // Same needle rule as G0 using angles: with ATol 0.2 and GraphScale 1, an
                        // angle of 0.5 gives v equal to 2.5 times the normal.
                        if (dot.Angles[i] != 0)
                            v = dot.Normals[i] * Model.CurrentProfile.GraphScale / maxangle * dot.Angles[i];
                        var start = pt - v;
                        var end = pt + v;
                        startPoints.Add(start);
                        endPoints.Add(end);
                        if (new Line(pt, start).Length < 1e-8)
                            continue;
                        var color = dot.Angles[i] > Model.CurrentProfile.ATol ? System.Drawing.Color.Red : PassColor;
                        e.Display.DrawLine(start, end, color);
                    }
                    e.Display.DrawPolyline(startPoints, System.Drawing.Color.Blue, 1);
                    e.Display.DrawPolyline(endPoints, System.Drawing.Color.Blue, 1);
                }
            }

            // G2
            if (Model.CurrentProfile.DotMode == ContinuityType.G2)
            {
                if (maxrels.Count > 0)
                    maxre = maxrels.Max();
                foreach (var dot in Model.EvaluationDots)
                {
                    if (!shouldBeVisible(dot))
                        continue;
                    // Level None dots are skipped in G2 mode even when current, so they never get
                    // a graph here.
                    if (ContinuityType.None == dot.Level)
                        continue;
                    if (dot.Level == ContinuityType.G1 && dot.MaxRel > Model.CurrentProfile.CRTol)
                        maxrels.Add(dot.MaxRel);
                    bool currentDot = dot.id == Model.CurrentDotIndex;
                    bool lessThanTolerance = dot.Level == ContinuityType.G2;
                    bool showGoodEdges = this.Model.CurrentProfile.ShowGoodEdges;
                    bool LevelIsG1 = dot.Level == ContinuityType.G1;
                    // G2-level dots are hidden unless current, dots above CRMax are hidden unless
                    // ShowFiltered is on, and with ShowGoodEdges off only G1-level dots remain.
                    bool OutsideBounds = dot.MaxRel > Model.CurrentProfile.CRMax && !Model.CurrentProfile.ShowFiltered;
                    if (!currentDot && lessThanTolerance)
                        continue;
                    if (!currentDot && OutsideBounds)
                        continue;
                    if (!currentDot && !showGoodEdges && !LevelIsG1)
                        continue;
                    var startPoints = new List<Point3d>();
                    var endPoints = new List<Point3d>();
                    for (int i = 0; i < dot.EvalPoints.Count; i++)
                    {
                        if (dot.Normals.Count <= i || dot.Rels.Count <= i)
                            continue;
                        if (dot.Normals[i] == Vector3d.Unset)
                            continue;
                        var pt = dot.EvalPoints[i];
                        double rel = dot.Rels[i];
                        // Unlike the other modes the Rels value is not divided by a tolerance: rel
                        // 0.1 with GraphScale 1 gives v equal to 0.1 times the normal.
                        var v = dot.Normals[i] * Model.CurrentProfile.GraphScale * rel;
                        var start = pt - v;
                        var end = pt + v;
                        startPoints.Add(start);
                        endPoints.Add(end);
                        if (new Line(pt, start).Length < 1e-8)
                            continue;
                        var color = dot.Rels[i] > Model.CurrentProfile.CRTol ? System.Drawing.Color.Red : PassColor;
                        e.Display.DrawLine(start, end, color);
                    }
                    e.Display.DrawPolyline(startPoints, System.Drawing.Color.Blue, 1);
                    e.Display.DrawPolyline(endPoints, System.Drawing.Color.Blue, 1);
                }
            }
        }

        /// <summary>
        /// Unions the boxes of normal, unlocked, non-hidden, non-deleted, non-light objects and
        /// inflates the result by GraphScale to leave room for needles that reach beyond the
        /// objects.
        /// </summary>
        internal void CalcBbox(out BoundingBox bb)
        {
            var settings = new ObjectEnumeratorSettings
            {
                NormalObjects = true,
                LockedObjects = false,
                IncludeLights = false,
                HiddenObjects = false,
                DeletedObjects = false
            };
            var objects = this.Doc.Objects.GetObjectsByType<RhinoObject>(settings);

            BoundingBox box = new BoundingBox();
            foreach (var obj in objects)
            {
                BoundingBox objBox = obj.Geometry.GetBoundingBox(false);
                box.Union(objBox);
            }
            box.Inflate(Model.CurrentProfile.GraphScale);
            bb = box;
        }

        /// <summary>
        /// Rhino uses the extents reported here when setting the view's clipping range, so the
        /// inflated scene box keeps graphs standing off the surfaces from being clipped.
        /// </summary>
        protected override void CalculateBoundingBox(CalculateBoundingBoxEventArgs e)
        {
            CalcBbox(out var bb);
            e.IncludeBoundingBox(bb);
        }
        protected override void PostDrawObjects(DrawEventArgs e)
        {
            if (e.RhinoDoc.RuntimeSerialNumber != this.Model.Doc.RuntimeSerialNumber)
                return;
            if (Model.EvaluationDots.Count == 0)
                return;
            if (Model.CurrentProfile.ConduitVisible == false)
                return;
            if (!Model.CurrentProfile.labelsOrGraph.HasFlag(ConduitItems.Graphs))
                return;
            // An exception ends only this frame's graph drawing; the message reaches the command
            // line only when a debugger is attached and IsLoggedInAsTelteRaUser is true.
            try
            {
                DrawGraphs(e);
            }
            catch (Exception ex)
            {
                
                if (System.Diagnostics.Debugger.IsAttached && RhinoApp.IsLoggedInAsTelteRaUser)
                {
                    RhinoApp.WriteLine("error in conduit");
                    RhinoApp.WriteLine(ex.Message);
                }
            }
        }

        /// <summary>
        /// Only the first curve in Edges is drawn, at WireThickness pixels; an empty Edges
        /// collection throws, which DrawForeground's catch absorbs.
        /// </summary>
        private void DrawWires(DrawEventArgs e, EvalDot d, System.Drawing.Color color)
        {
            if (e.RhinoDoc.RuntimeSerialNumber != this.Model.Doc.RuntimeSerialNumber)
                return;
            e.Display.DrawCurve(d.Edges[0], color, Model.CurrentProfile.WireThickness);

        }

        protected override void DrawOverlay(DrawEventArgs e)
        {
            if (e.RhinoDoc.RuntimeSerialNumber != this.Model.Doc.RuntimeSerialNumber)
                return;
            if (Model.EvaluationDots.Count == 0)
                return;
            if (!Model.CurrentProfile.ConduitVisible)
                return;
            var cameraLocation = e.Viewport.CameraLocation;
            var cameraZ = e.Viewport.CameraZ;
            // Overlay labels belong to the current dot only; -1 means none is selected, and an
            // index matching no dot id also draws nothing.
            if (Model.CurrentDotIndex == -1)
                return;
            var dot = Model.EvaluationDots.FirstOrDefault(d => d.id == Model.CurrentDotIndex);
            if (dot == null)
                return;
            // vec points up the screen along CameraY with a world length of 40 / scale, where
            // scale is pixels per world unit at MinG0; at 20 pixels per unit it is 2 units, so
            // leaders and labels sit about 40 pixels above their points.
            var vec = e.Viewport.CameraY;
            e.Viewport.GetWorldToScreenScale(dot.MinG0, out var scale);
            vec *= (40 / scale);
            // Draws one sample's leader and text dot, formatted by mode: G2 shows Abs with four
            // decimals and Rels with three in parentheses, G1 the angle with three, and the
            // default the distance with Model.Precision decimals. Invariant culture keeps the
            // decimal point a period in every locale.
            void drawmini(EvalDot dot, int i)
            {
                if (!shouldBeVisible(dot))
                    return;
                var pt = dot.EvalPoints[i];
                var ve = vec;
                var ptVec = pt + ve;
                string textToDraw;
                switch (this.Model.CurrentProfile.DotMode)
                {
                    case ContinuityType.G2:
                        textToDraw = string.Format(System.Globalization.CultureInfo.InvariantCulture, "{0:F4}({1:F3})", dot.Abs[i], dot.Rels[i]);
                        break;
                    case ContinuityType.G1:
                        textToDraw = dot.Angles[i].ToString("F3", System.Globalization.CultureInfo.InvariantCulture);
                        break;
                    default:
                        textToDraw = dot.Dists[i].ToString($"F{Model.Precision}", System.Globalization.CultureInfo.InvariantCulture);
                        break;
                }
                e.Display.DrawLine(pt, ptVec, MyColor);
                var td = new TextDot(textToDraw, ptVec) { FontHeight = Model.CurrentProfile.TextDotHeight };
                e.Display.DrawDot(td, MyColor, System.Drawing.Color.Black, MyColor);
            }
            // Labels the dot's maximum at MaxG0, MaxG1 or MaxG2 by mode, prefixed "Max: ", filled
            // with warningColor when it exceeds DTol, ATol or CRTol and with PassColor otherwise.
            void drawDotOverlay(EvalDot dot)
            {
                if (!shouldBeVisible(dot))
                    return;
                Point3d pt;
                switch (this.Model.CurrentProfile.DotMode)
                {
                    case ContinuityType.G2:
                        pt = dot.MaxG2;
                        break;
                    case ContinuityType.G1:
                        pt = dot.MaxG1;
                        break;
                    default:
                        pt = dot.MaxG0;
                        break;
                }

                string text;
                switch (this.Model.CurrentProfile.DotMode)
                {
                    case ContinuityType.G2:
                        text = dot.MaxAbs.ToString("F4", System.Globalization.CultureInfo.InvariantCulture) + " (" + dot.MaxRel.ToString("F3", System.Globalization.CultureInfo.InvariantCulture) + ")";
                        break;
                    case ContinuityType.G1:
                        text = dot.MaxAngle.ToString("F3", System.Globalization.CultureInfo.InvariantCulture) ?? "";
                        break;
                    default:
                        text = dot.MaxDist.ToString("F" + Model.Precision.ToString(), System.Globalization.CultureInfo.InvariantCulture) ?? "";
                        break;
                }
                text = "Max: " + text;
                var td = new TextDot(text, pt);
                td.FontHeight = this.Model.CurrentProfile.TextDotHeight;
                bool Higher;
                switch (this.Model.CurrentProfile.DotMode)
                {
                    case ContinuityType.G2:
                        Higher = dot.MaxRel > this.Model.CurrentProfile.CRTol;
                        break;
                    case ContinuityType.G1:
                        Higher = dot.MaxAngle > this.Model.CurrentProfile.ATol;
                        break;
                    default:
                        Higher = dot.MaxDist > this.Model.CurrentProfile.DTol;
                        break;
                }
                switch (this.Model.CurrentProfile.DotMode)
                {
                    case ContinuityType.G2:
                        pt = dot.MaxG2;
                        break;
                    case ContinuityType.G1:
                        pt = dot.MaxG1;
                        break;
                    default:
                        pt = dot.MaxG0;
                        break;
                }

                // The text dot is moved from the maximum point to the end of the leader before
                // drawing.
                var textDotPt = pt + vec;
                td.Point = textDotPt;
                e.Display.DrawLine(pt, pt + vec, MyColor);
                if (Higher)
                {
                    e.Display.DrawDot(td, warningColor, System.Drawing.Color.White, warningColor);
                }
                else
                    e.Display.DrawDot(td, PassColor, System.Drawing.Color.White, PassColor);
            }
            try
            {
                // Samples are sorted by the dot product of their offset from the camera with
                // CameraZ, so labels are drawn in order along the view axis and later ones overlap
                // earlier ones.
                var pts = dot.EvalPoints.Select((pt, i) => new { Index = i, ZProjection = Vector3d.Multiply(pt - cameraLocation, cameraZ) });
                var sortedPts = pts.OrderBy(x => x.ZProjection);
                // Only indices 0, 10, 20 and so on get a label; with 50 samples that is 5 labels.
                // The maximum label is drawn after them so it stays on top.
                var everyTenth = Enumerable.Range(0, dot.EvalPoints.Count).Where(i => i % 10 == 0).ToHashSet();
                foreach (var point in sortedPts)
                {
                    var index = point.Index;
                    if (everyTenth.Contains(index))
                        drawmini(dot, index);
                }
                drawDotOverlay(dot);
            }
            catch (Exception ex)
            {
                // A failure, such as an index past the end of Abs or Rels, stops the remaining
                // labels for this frame; the counts are printed so they can be compared with
                // EvalPoints.
                if (System.Diagnostics.Debugger.IsAttached && RhinoApp.IsLoggedInAsTelteRaUser)
                {
                    RhinoApp.WriteLine("error in dot conduit");
                    RhinoApp.WriteLine("Abs count: {0}", dot.Abs.Count);
                    RhinoApp.WriteLine("Rels count: {0}",dot.Rels.Count);
                    RhinoApp.WriteLine(ex.Message);
                }
            }
        }
        protected override void DrawForeground(DrawEventArgs e)
        {
            // UIDot visibility is updated on every frame before the document guard and outside the
            // try block, so it follows object hiding and the Labels flag even in frames from other
            // documents.
            foreach (EvalDot evalDot in Model.EvaluationDots)
            {
                evalDot.UIDot.Visible = shouldBeVisible(evalDot) &&
                    this.Model.CurrentProfile.labelsOrGraph.HasFlag(ConduitItems.Labels) && evalDot.UIDot.DetermineDotVisibility();
            }
            if (e.RhinoDoc.RuntimeSerialNumber != this.Model.Doc.RuntimeSerialNumber)
                return;
            if (Model.EvaluationDots.Count == 0)
                return;
            if (Model.CurrentProfile.ConduitVisible == false)
                return;
            // Wires are tied to the Labels flag, so turning Labels off in labelsOrGraph hides both
            // the wires and the UIDots.
            if (!Model.CurrentProfile.labelsOrGraph.HasFlag(ConduitItems.Labels))
                return;
            try
            {
                foreach (var dot in this.Model.EvaluationDots)
                {
                    if (!shouldBeVisible(dot))
                        continue;
                    // Wire color follows the dot's level using the profile's Eto colors converted
                    // to System.Drawing; any other level value falls back to AliceBlue.
                    this.Color
                    = dot.Level switch
                    {
                        ContinuityType.G0 => this.Model.CurrentProfile.G0Color.ToSystemDrawing(),
                        ContinuityType.G1 => this.Model.CurrentProfile.G1Color.ToSystemDrawing(),
                        ContinuityType.G2 => this.Model.CurrentProfile.G2Color.ToSystemDrawing(),
                        ContinuityType.None => this.Model.CurrentProfile.FailColor.ToSystemDrawing(),
                        _ => System.Drawing.Color.AliceBlue,
                    };
                    DrawWires(e, dot, Color);
                }
            }
            catch (Exception ex)
            {
                if (System.Diagnostics.Debugger.IsAttached && Rhino.RhinoApp.IsLoggedInAsTelteRaUser)
                    Rhino.RhinoApp.WriteLine(ex.Message);
            }
        }
    }
}
