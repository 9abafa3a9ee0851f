/*
 * Implements the edit-mode side of the curve-array view model: a static routine that draws an
 * interactive rotation protractor into a display event, teardown of the on-screen grips, and a
 * widget colour palette rebuilt only when the appearance colours change. Entering edit mode starts
 * from a selected array member. It reads the parameters and drive curve stamped in its user data,
 * restores every view-model property in a fixed order, and hides that array's members while
 * remembering their attributes. It then rebuilds the preview and grips. The ids of the hidden
 * members let the caller later show or delete them through the id helpers. Match either extends a
 * live array to more curves or edges through an interactive add/remove pick loop, or copies an
 * existing array.
 */
using Eto.Forms;
using Rhino;
using Rhino.Commands;
using Rhino.Display;
using Rhino.Geometry;
using Rhino.Input;
using Rhino.Input.Custom;
using Rhino.UI;
using System;
using Rhino.ApplicationSettings;
using Rhino.DocObjects;
using Rhino.Render;
using Rhino.Runtime;
using System.Collections.Generic;
using System.Drawing;
using System.Globalization;
using System.Linq;
using System.Net.Http;
using System.Runtime.InteropServices;
using static Rhino.UI.EtoExtensions;
using Rhino.DocObjects.Tables;
using System.Security.Cryptography;

namespace Commands.Commands.ArrayCurveAdvanced
{
    public partial class ArrayCurveAdvancedViewModel : ViewModel
    {
        /// <summary>
        /// Lays out the protractor on a circle around anchor, in the plane spanned by zeroDir and a
        /// perpendicular in-plane direction, then draws it in layers. The tick and label overlay
        /// appears only on hover or drag. A value stub arc and the grip are always drawn. The drag
        /// wedge and chevrons appear only while dragging. The value readout appears while hovering
        /// or dragging. Tick density and label spacing adapt to the current zoom.
        /// </summary>
        private static void DrawRotationProtractor(
            Rhino.Display.DrawEventArgs args,
            Rhino.Geometry.Point3d anchor,
            Rhino.Geometry.Vector3d axis,
            Rhino.Geometry.Vector3d zeroDir,
            double radius,
            double valueDeg,
            System.Drawing.Color color,
            System.Drawing.Color crosshair,
            bool mouseOver,
            bool dragging,
            double dragStartDeg,
            float gripRadius,
            string labelFormat)
        {
            // A zero or negative radius draws nothing, so no layer below has to deal with a
            // degenerate circle.
            if (radius <= RhinoMath.ZeroTolerance)
                return;

            // Unitize returns false for a zero-length vector, so a degenerate axis falls back to
            // world Z rather than producing NaN directions.
            if (!axis.Unitize())
                axis = Rhino.Geometry.Vector3d.ZAxis;
            // A zero-length zero direction falls back to world X for the same reason.
            if (!zeroDir.Unitize())
                zeroDir = Rhino.Geometry.Vector3d.XAxis;

            // The cross product is zero when zeroDir is parallel to axis; world Y is then used so
            // the plane still has two spanning directions.
            var columnDir = Rhino.Geometry.Vector3d.CrossProduct(axis, zeroDir);
            if (!columnDir.Unitize())
                columnDir = Rhino.Geometry.Vector3d.YAxis;

            // In this plane angle 0 lies along zeroDir and 90° along columnDir, which is how every
            // angle below is mapped to a point.
            var circlePlane = new Rhino.Geometry.Plane(anchor, zeroDir, columnDir);
            var circle = new Rhino.Geometry.Circle(circlePlane, radius);

            var radValue = RhinoMath.ToRadians(valueDeg);
            // Places the grip on the rim at valueDeg. For example, valueDeg 90 gives anchor +
            // columnDir * radius.
            var gripOnProtractor = anchor + (zeroDir * Math.Cos(radValue) + columnDir * Math.Sin(radValue)) * radius;

            bool hover = mouseOver || dragging;
            // Zoom-aware tick density: screenRadius is the on-screen length of one world unit
            // along the camera X axis, so pxPerDeg estimates the screen pixels per degree.
            var xf = args.Display.Viewport.GetTransform(
                Rhino.DocObjects.CoordinateSystem.World,
                Rhino.DocObjects.CoordinateSystem.Screen);
            var cameraX = args.Display.Viewport.CameraX;
            if (!cameraX.Unitize())
                cameraX = Rhino.Geometry.Vector3d.XAxis;
            var s1 = new Rhino.Geometry.Point3d(anchor);       s1.Transform(xf);
            var s2 = new Rhino.Geometry.Point3d(anchor + cameraX); s2.Transform(xf);
            var screenRadius = new Rhino.Geometry.Point2d(s1.X, s1.Y).DistanceTo(new Rhino.Geometry.Point2d(s2.X, s2.Y));
            // Worked example: with 10 screen px per world unit and radius 18, pxPerDeg = 10 * 36 /
            // 360 = 1 px per degree.
            var pxPerDeg = screenRadius * (2 * radius) / 360.0;
            // Starts from the first ladder entry. The loop then keeps the last entry, in ladder
            // order, whose tick spacing reaches 3.5 px; if none does, the first entry stays.
            var stepDeg = AngleStepLadder[0];
            foreach (var candidate in AngleStepLadder)
            {
                if (pxPerDeg * candidate >= 3.5)
                    stepDeg = candidate;
            }

            if (hover)
            {
                // Hover tick overlay: hairlines every snap step, longer and thicker at
                // multiples of 45° and 90°.
                var hoverColor = System.Drawing.Color.FromArgb(140, crosshair.R, crosshair.G, crosshair.B);
                args.Display.DrawCircle(circle, hoverColor, 1);
                // These are parallel arrays, coarsest first: tickSizes holds the angular classes
                // in degrees, and tickPct holds the matching tick length as a fraction of the
                // radius.
                var tickSizes = new double[] { 15, 5, 1, 0.5, 0.25, 0.1, 0.05, 0.025, 0.01 };
                var tickPct = new double[] { 0.08, 0.048, 0.029, 0.017, 0.01, 0.006, 0.0036, 0.0022, 0.0013 };
                // Steps by the zoom-chosen stepDeg. Repeated addition accumulates floating error,
                // which is why the angle is rounded to 9 decimals before the divisibility tests.
                for (double angleDeg = 0; angleDeg < 360.0; angleDeg += stepDeg)
                {
                    var quantized = Math.Round(angleDeg, 9);
                    // If no size class divides the angle, the tick keeps the shortest length and a
                    // 1 px width.
                    var tickLength = tickPct[tickPct.Length - 1];
                    var tickThickness = 1;

                    // Walks from coarse to fine and takes the first class that divides the angle.
                    // Classes finer than stepDeg are never tested. Example with stepDeg 5: 30°
                    // matches 15 (length 0.08, width 2), 35° matches 5 (length 0.048, width 2),
                    // and 90° gets 0.08 * 1.8 = 0.144 with width 3.
                    for (var i = 0; i < tickSizes.Length; i++)
                    {
                        if (tickSizes[i] < stepDeg - 1e-9) break;
                        var rem = quantized % tickSizes[i];
                        // Folding the remainder to min(rem, size - rem) also catches angles a hair
                        // below a multiple, such as 14.9999999999 for size 15.
                        rem = Math.Min(rem, tickSizes[i] - rem);
                        if (rem < 1e-9)
                        {
                            tickLength = tickPct[i];
                            var mult90 = Math.Abs(quantized % 90.0) < 1e-6;
                            var mult45 = Math.Abs(quantized % 45.0) < 1e-6;
                            if (mult90)      { tickLength *= 1.80; tickThickness = 3; break; }
                            if (mult45)      { tickLength *= 1.40; tickThickness = 2; break; }
                            tickThickness = (i <= 1) ? 2 : 1;
                            break;
                        }
                    }

                    var rad = RhinoMath.ToRadians(angleDeg);
                    var dir = zeroDir * Math.Cos(rad) + columnDir * Math.Sin(rad);
                    // Each tick runs inward from the rim by tickLength * radius world units.
                    args.Display.DrawLine(anchor + dir * (radius - tickLength * radius), anchor + dir * radius,
                        hoverColor, tickThickness);
                }

                // Label step: target ~30 screen px between consecutive labels so they
                // never collide at any zoom. Labels are drawn in the crosshair color.
                var labelStepCandidates = new double[] { 90, 45, 15, 5 };
                // Because the candidates descend, the finest step still giving at least 30 px
                // between labels wins, with 90 as the fallback. At 1 px per degree, 90 and 45
                // qualify but 15 does not, so labelStep becomes 45.
                var labelStep = 90.0;
                foreach (var candidate in labelStepCandidates)
                {
                    if (pxPerDeg * candidate >= 30) labelStep = candidate;
                }
                var labelColor = System.Drawing.Color.FromArgb(200, crosshair.R, crosshair.G, crosshair.B);
                for (double angleDeg = 0; angleDeg < 360.0; angleDeg += labelStep)
                {
                    var rad = RhinoMath.ToRadians(angleDeg);
                    var dir = zeroDir * Math.Cos(rad) + columnDir * Math.Sin(rad);

                    var tickTip = anchor + dir * radius;
                    var screenA = new Rhino.Geometry.Point3d(tickTip); screenA.Transform(xf);

                    // Moves about 5 screen pixels outward in world units. This point is used only
                    // to find the outward radial direction as it appears on screen.
                    var offsetWorld = anchor + dir * (radius + 5.0 / Math.Max(screenRadius, 1e-6));
                    var screenB = new Rhino.Geometry.Point3d(offsetWorld); screenB.Transform(xf);
                    double sDirX = screenB.X - screenA.X, sDirY = screenB.Y - screenA.Y;
                    var sLen = Math.Sqrt(sDirX * sDirX + sDirY * sDirY);
                    // When the radial direction collapses on screen, as when the disc is seen
                    // edge-on, that label is skipped instead of dividing by zero.
                    if (sLen < 1e-6) continue;
                    sDirX /= sLen; sDirY /= sLen;

                    // 22 px outboard in screen: enough clearance for "135° " etc. without sitting on the arc.
                    var labelScreen = new Rhino.Geometry.Point2d(screenA.X + sDirX * 22, screenA.Y + sDirY * 22);
                    // The "0" format with the invariant culture yields whole degrees, for example
                    // "135°", regardless of the user's locale.
                    var text = angleDeg.ToString("0", System.Globalization.CultureInfo.InvariantCulture) + "°";
                    args.Display.Draw2dText(text, labelColor, labelScreen, true, 14);
                }
            }
            // Axis-colored value stub — a 30° arc centered on the current grip angle, always
            // visible so the user can see the current value and grab it without first hovering.
            var centerToGripDir = gripOnProtractor - anchor;
            // Falls back to zeroDir if the grip direction cannot be normalised.
            if (!centerToGripDir.Unitize())
                centerToGripDir = zeroDir;

            // The stub spans ±15° about the grip direction, rotated around the axis. The
            // three-point arc therefore passes through the grip itself.
            const double arcHalfAngleRadDefault = 15.0 * Math.PI / 180.0;
            var stubStartDir = centerToGripDir;
            stubStartDir.Rotate(-arcHalfAngleRadDefault, axis);
            var stubEndDir = centerToGripDir;
            stubEndDir.Rotate(arcHalfAngleRadDefault, axis);
            args.Display.DrawArc(
                new Rhino.Geometry.Arc(anchor + stubStartDir * radius, gripOnProtractor, anchor + stubEndDir * radius),
                color, 2);

            if (dragging)
            {
                // Axis ray anchor→grip and the center anchor dot in axis colour, so the user
                // can track which axis they're rotating around.
                args.Display.DrawLine(anchor, gripOnProtractor, color, 1);
                args.Display.DrawPoint(anchor, PointStyle.Photon, mouseOver ? 3.0f : 2.0f, color);

                // Shrinking angular wedge from drag start to current — axis colour.
                var currentRad = RhinoMath.ToRadians(valueDeg);
                var startRad = RhinoMath.ToRadians(dragStartDeg);
                // Wraps the sweep into [-π, π] so the wedge follows the shorter way round. For
                // example, a start of 350° and a current value of 10° give -340°, which wraps to
                // +20°.
                var delta = currentRad - startRad;
                while (delta > Math.PI) delta -= 2 * Math.PI;
                while (delta < -Math.PI) delta += 2 * Math.PI;

                if (Math.Abs(delta) > RhinoMath.ZeroTolerance)
                {
                    var startDir = zeroDir;
                    // Rotating a vector ignores the rotation centre, so the origin serves only as
                    // a placeholder point.
                    startDir.Transform(Rhino.Geometry.Transform.Rotation(startRad, axis, Rhino.Geometry.Point3d.Origin));
                    if (startDir.Unitize())
                    {
                        args.Display.DrawLine(anchor, anchor + startDir * radius, color, 1);

                        // Draws five concentric faint arcs at 100%, 80%, 60%, 40% and 20% of the
                        // radius, all over the same angular sweep.
                        const int wedgeSteps = 5;
                        for (var s = 0; s < wedgeSteps; s++)
                        {
                            var frac = 1.0 - (double)s / wedgeSteps;
                            var stepR = radius * frac;
                            // The mid-angle point makes the three-point arc bend through the swept
                            // side rather than the complementary one.
                            var midRad = startRad + delta * 0.5;
                            var midDir = zeroDir;
                            midDir.Transform(Rhino.Geometry.Transform.Rotation(midRad, axis, Rhino.Geometry.Point3d.Origin));
                            var endDir = zeroDir;
                            endDir.Transform(Rhino.Geometry.Transform.Rotation(currentRad, axis, Rhino.Geometry.Point3d.Origin));
                            endDir.Unitize();
                            var p1 = anchor + startDir * stepR;
                            var p2 = anchor + midDir * stepR;
                            var p3 = anchor + endDir * stepR;
                            var arc = new Rhino.Geometry.Arc(p1, p2, p3);
                            // Three-point arcs that come out invalid, such as ones from coincident
                            // points, are skipped rather than drawn.
                            if (arc.IsValid)
                                args.Display.DrawArc(arc,
                                    System.Drawing.Color.FromArgb(60, color.R, color.G, color.B), 1);
                        }
                    }
                }

                // Chevrons orbit the rim showing rotational direction of the current drag —
                // axis colour, alpha-faded.
                var chevronSize = radius * 0.048; // 5 mm at 104 mm radius
                // Four chevrons sit 90° apart, the first one 20° ahead of the current angle.
                const int chevronCount = 4;
                const double chevronOffsetRad = 20.0 * Math.PI / 180.0;
                for (var cv = 0; cv < chevronCount; cv++)
                {
                    var chAngleRad = currentRad + chevronOffsetRad + 2 * Math.PI * cv / chevronCount;
                    var chRadialDir = zeroDir;
                    chRadialDir.Transform(Rhino.Geometry.Transform.Rotation(chAngleRad, axis, Rhino.Geometry.Point3d.Origin));
                    chRadialDir.Unitize();
                    // axis × radial gives the tangent toward increasing angle, which is the
                    // direction the chevron tip points.
                    var chTangentDir = Rhino.Geometry.Vector3d.CrossProduct(axis, chRadialDir);
                    chTangentDir.Unitize();
                    // The triangle's tip lies one chevronSize ahead along the tangent. Its base
                    // sits half a size behind, spread half a size inward and outward along the
                    // radius.
                    var chTip = anchor + chRadialDir * radius + chTangentDir * chevronSize;
                    var chA = anchor + chRadialDir * radius - chTangentDir * chevronSize * 0.5 + chRadialDir * chevronSize * 0.5;
                    var chB = anchor + chRadialDir * radius - chTangentDir * chevronSize * 0.5 - chRadialDir * chevronSize * 0.5;
                    args.Display.DrawPolygon(
                        new[] { chTip, chA, chB },
                        System.Drawing.Color.FromArgb(60, color.R, color.G, color.B),
                        filled: true);
                }
            }

            // Axis-colored grip so it's always visually a "rotation handle" — on the same disc
            // plane as the protractor.
            args.Display.DrawPoint(gripOnProtractor, PointStyle.Photon, gripRadius, color);

            // hover already includes dragging, so this block runs in both states.
            if (hover || dragging)
            {
                // Ray from anchor to grip — axis colour.
                args.Display.DrawLine(anchor, gripOnProtractor, color, 1);
                // Center anchor dot.
                args.Display.DrawPoint(anchor, PointStyle.Photon, mouseOver ? 3.0f : 2.0f, color);

                // Live value readout placed 24 px above the grip in SCREEN space and mapped back
                // to world, so the text renders right-way-up regardless of camera orientation.
                var screenToWorld = args.Display.Viewport.GetTransform(
                    Rhino.DocObjects.CoordinateSystem.Screen,
                    Rhino.DocObjects.CoordinateSystem.World);
                var gripScreen = new Rhino.Geometry.Point3d(gripOnProtractor);
                gripScreen.Transform(xf);
                // Screen Y grows downward, so subtracting 24 moves the label up. The screen Z is
                // kept so the back-transformed point stays at the grip's depth.
                const double labelOffsetScreenPx = 24.0;
                var labelScreen = new Rhino.Geometry.Point3d(
                    gripScreen.X,
                    gripScreen.Y - labelOffsetScreenPx,
                    gripScreen.Z);
                var labelWorld = new Rhino.Geometry.Point3d(labelScreen);
                labelWorld.Transform(screenToWorld);
                // During drag, label snaps to the same increment as the angle; otherwise ride
                // the value's natural decimal weight so 1.234 stays 1.234 when idle/hovering.
                // Widget text is dark on light, regardless of theme.
                var labelDecimals = dragging ? DegreeDecimals(stepDeg) : DegreeDecimals(valueDeg);
                // labelFormat is a composite format string, and its {0} placeholder receives the
                // value formatted with the chosen number of decimals.
                args.Display.DrawDot(labelWorld, string.Format(labelFormat, valueDeg.ToString("F" + labelDecimals, System.Globalization.CultureInfo.InvariantCulture)),
                    System.Drawing.Color.FromArgb(50, 50, 50), System.Drawing.Color.White);
            }
        }

        /// <summary>
        /// Removes all grips from the document and nulls the references so the next
        /// CreateGrips invocation builds fresh widgets.
        /// </summary>
        public void ClearGrips()
        {
            // Each of the eighteen grip fields is removed from the view UI and nulled. The null
            // checks make repeated calls harmless.
            if (m_start_grip != null) { Document.ViewUserInterface.Remove(m_start_grip); m_start_grip = null; }
            if (m_end_grip != null) { Document.ViewUserInterface.Remove(m_end_grip); m_end_grip = null; }
            if (m_start_size_grip != null) { Document.ViewUserInterface.Remove(m_start_size_grip); m_start_size_grip = null; }
            if (m_start_size_grip_xneg != null) { Document.ViewUserInterface.Remove(m_start_size_grip_xneg); m_start_size_grip_xneg = null; }
            if (m_start_size_grip_zpos != null) { Document.ViewUserInterface.Remove(m_start_size_grip_zpos); m_start_size_grip_zpos = null; }
            if (m_start_size_grip_corner != null) { Document.ViewUserInterface.Remove(m_start_size_grip_corner); m_start_size_grip_corner = null; }
            if (m_end_size_grip != null) { Document.ViewUserInterface.Remove(m_end_size_grip); m_end_size_grip = null; }
            if (m_end_size_grip_xneg != null) { Document.ViewUserInterface.Remove(m_end_size_grip_xneg); m_end_size_grip_xneg = null; }
            if (m_end_size_grip_zpos != null) { Document.ViewUserInterface.Remove(m_end_size_grip_zpos); m_end_size_grip_zpos = null; }
            if (m_end_size_grip_corner != null) { Document.ViewUserInterface.Remove(m_end_size_grip_corner); m_end_size_grip_corner = null; }
            if (m_mid_size_grip != null) { Document.ViewUserInterface.Remove(m_mid_size_grip); m_mid_size_grip = null; }
            if (m_mid_size_grip_xneg != null) { Document.ViewUserInterface.Remove(m_mid_size_grip_xneg); m_mid_size_grip_xneg = null; }
            if (m_mid_size_grip_zneg != null) { Document.ViewUserInterface.Remove(m_mid_size_grip_zneg); m_mid_size_grip_zneg = null; }
            if (m_n_offset_grip != null) { Document.ViewUserInterface.Remove(m_n_offset_grip); m_n_offset_grip = null; }
            if (m_rotation_grip != null) { Document.ViewUserInterface.Remove(m_rotation_grip); m_rotation_grip = null; }
            if (m_spacing_grip != null) { Document.ViewUserInterface.Remove(m_spacing_grip); m_spacing_grip = null; }
            if (m_roll_grip != null) { Document.ViewUserInterface.Remove(m_roll_grip); m_roll_grip = null; }
            if (m_pitch_grip != null) { Document.ViewUserInterface.Remove(m_pitch_grip); m_pitch_grip = null; }
        }

        /// <summary>
        /// Reads the crosshair, U/V/W axis and feedback colours from the current appearance
        /// settings each time it is called.
        /// </summary>
        private static GripColorPalette BuildPalette()
        {
            return new GripColorPalette(
                AppearanceSettings.CrosshairColor,
                AppearanceSettings.GetWidgetColor(WidgetColor.UAxisColor),
                AppearanceSettings.GetWidgetColor(WidgetColor.VAxisColor),
                AppearanceSettings.GetWidgetColor(WidgetColor.WAxisColor),
                AppearanceSettings.FeedbackColor);
        }

        /// <summary>
        /// Combines the five ARGB values in a 17/31 multiply-add chain. unchecked lets the
        /// multiplication wrap instead of throwing on overflow.
        /// </summary>
        private static int FingerprintPalette(GripColorPalette p)
        {
            unchecked
            {
                int h = 17;
                h = h * 31 + p.CrosshairColor.ToArgb();
                h = h * 31 + p.UAxisColor.ToArgb();
                h = h * 31 + p.VAxisColor.ToArgb();
                h = h * 31 + p.WAxisColor.ToArgb();
                h = h * 31 + p.FeedbackColor.ToArgb();
                return h;
            }
        }

        /// <summary>
        /// A fresh palette is built on every call, but it replaces the stored one only when none
        /// exists yet or the fingerprint changed. Otherwise the existing instance is kept.
        /// </summary>
        private void RefreshPaletteIfNeeded()
        {
            var fresh = BuildPalette();
            var fp = FingerprintPalette(fresh);
            if (m_palette == null || fp != m_palette_fingerprint)
            {
                m_palette = fresh;
                m_palette_fingerprint = fp;
            }
        }

        private void ApplySessionFromUserData(ArrayCurveAdvancedUserData ud, ArrayCurveAdvancedParameters p)
        {
            // The source objects are assigned before the settings below, which observe them.
            UseSpanPercent = p.SpanLengthMode == ArrayCurveSpanLengthMode.Percentage;
            // Object-size mode is always switched off when a session is restored.
            UseObjectSize = false;
            if (ud.WasBlockMode)
            {
                // Block mode selects the second mode entry. It writes the block id field directly
                // and then raises the change for BlockSelectedIndex, so bound controls pick it up.
                // Source objects are cleared.
                ModeSelectedIndex = 1;
                m_selected_block_id = ud.BlockDefinitionId;
                RaisePropertyChanged(nameof(BlockSelectedIndex));
                SelectedRhinoObjects = Array.Empty<RhinoObject>();
            }
            else
            {
                ModeSelectedIndex = 0;
                // Hydrate the source objects, one per SourceIndex, so duplicate rows don't
                // array the same source twice.
                var objs = Document.Objects.GetObjectList(ObjectType.AnyObject).ToArray();
                // Keys by SourceIndex, and the first valid object wins. Objects from another
                // command instance, with a negative index or an empty source id, or whose source
                // no longer exists are ignored.
                var bySourceIdx = new Dictionary<int, Rhino.DocObjects.RhinoObject>();
                foreach (var o in objs)
                {
                    var objectUserData = ArrayCurveAdvancedUserData.TryGet(o);
                    if (objectUserData is null) continue;
                    if (objectUserData.CommandInstance != ud.CommandInstance) continue;
                    if (objectUserData.SourceIndex < 0) continue;
                    if (bySourceIdx.ContainsKey(objectUserData.SourceIndex)) continue;
                    if (objectUserData.SourceObjectId == Guid.Empty) continue;
                    var src = Document.Objects.FindId(objectUserData.SourceObjectId);
                    if (src is null) continue;
                    bySourceIdx[objectUserData.SourceIndex] = src;
                }
                SelectedRhinoObjects = bySourceIdx.Values.ToArray();
            }
            m_parameters.OrientFromBoundingBoxCenter = p.OrientFromBoundingBoxCenter;

            // The stored midpoint is a fraction and the UI shows a percentage, so 0.5 becomes 50.
            MidpointLocationPercentage = p.MidPosition * 100.0;
            StartLocation = p.StartLocation;
            EndLocation = p.EndLocation;
            CenterObjectsOnCurveEnds = p.CenterObjectsOnEnds;
            SnapToKinks = p.SnapToKinks;
            // Enum modes are mapped onto the boolean UI toggles: per-segment repetition and
            // percentage spacing.
            RepeatSegments = p.ArrayCurveKinkMode == ArrayCurveKinkHandlingMode.RepeatPerSegment;
            SpacingMode = p.SpacingMode == ArrayCurveSpacingMode.Percentage;
            Spacing = p.Spacing;
            UseRotationSpacing = p.UseRotationSpacing;
            RelaxSpacing = p.RelaxSpacing;
            ObjectCount = p.ObjectCount;

            ScaleMode = p.ScaleMode;

            // Change notifications are raised explicitly for every Use flag and every size value
            // after assignment. This includes YUseStartSize, XUseStartSize and ZUseStartSize,
            // which are not assigned here.
            YStartSize = p.Y.Start; YUseMidSize = p.Y.MidEnabled; YMidSize = p.Y.Mid; YUseEndSize = p.Y.EndEnabled; YEndSize = p.Y.End;
            RaisePropertyChanged(nameof(YUseStartSize));
            RaisePropertyChanged(nameof(YUseMidSize));
            RaisePropertyChanged(nameof(YUseEndSize));
            XStartSize = p.X.Start; XUseMidSize = p.X.MidEnabled; XMidSize = p.X.Mid; XUseEndSize = p.X.EndEnabled; XEndSize = p.X.End;
            RaisePropertyChanged(nameof(XUseStartSize));
            RaisePropertyChanged(nameof(XUseMidSize));
            RaisePropertyChanged(nameof(XUseEndSize));
            ZStartSize = p.Z.Start; ZUseMidSize = p.Z.MidEnabled; ZMidSize = p.Z.Mid; ZUseEndSize = p.Z.EndEnabled; ZEndSize = p.Z.End;
            RaisePropertyChanged(nameof(ZUseStartSize));
            RaisePropertyChanged(nameof(ZUseMidSize));
            RaisePropertyChanged(nameof(ZUseEndSize));
            RaisePropertyChanged(nameof(YStartSize));
            RaisePropertyChanged(nameof(YMidSize));
            RaisePropertyChanged(nameof(YEndSize));
            RaisePropertyChanged(nameof(XStartSize));
            RaisePropertyChanged(nameof(XMidSize));
            RaisePropertyChanged(nameof(XEndSize));
            RaisePropertyChanged(nameof(ZStartSize));
            RaisePropertyChanged(nameof(ZMidSize));
            RaisePropertyChanged(nameof(ZEndSize));

            // BetweenExisting orientation references another object in the document; remember
            // the command instance stamped on that object.
            m_between_reference_instance = Guid.Empty;
            if (p.OrientationMode == ArrayCurveOrientationMode.BetweenExisting
                && ud.OrientationGeometryId != Guid.Empty)
            {
                var refUd = ArrayCurveAdvancedUserData.TryGet(Document?.Objects.FindId(ud.OrientationGeometryId));
                if (refUd != null)
                    m_between_reference_instance = refUd.CommandInstance;
            }
            OrientationObjectId = ud.OrientationGeometryId;

            OrientationSelectedIndex = (int)p.OrientationMode;
            // Runs only for BetweenExisting, after OrientationObjectId has been assigned above.
            if (p.OrientationMode == ArrayCurveOrientationMode.BetweenExisting)
                GetOrientationObject();
            FlipOrientation = p.FlipOrientation;
            // The stored alignment enums are translated to combo-box indices through the helpers.
            VerticalAlignmentSelectedIndex = ArrayCurveAlignmentHelpers.VerticalToUiIndex(p.VerticalAlignment);
            HorizontalAlignmentSelectedIndex = ArrayCurveAlignmentHelpers.HorizontalToUiIndex(p.HorizontalAlignment);
            RotationDegrees = p.RotationDegrees;
            PitchDegrees = p.PitchDegrees;
            RollDegrees = p.RollDegrees;

            // Restored last — the offset setters fire OnParametersChanged which reads the
            // state above.
            m_parameters.OffsetsAsPercentage = p.OffsetsAsPercentage;
            OffsetU = p.UOffset;
            OffsetV = p.VOffset;
            OffsetN = p.NOffset;
            RaisePropertyChanged(nameof(OffsetsAsPercent));
        }

        /// <summary>
        /// Enter edit mode from a selection containing one of our array objects.
        /// Returns the matched CommandInstance id and the list of object ids that were hidden.
        /// </summary>
        public bool TryEnterEditModeFromSelection(out Guid instanceId, out List<Guid> hiddenIds, out bool cancel)
        {
            instanceId = Guid.Empty;
            hiddenIds = new List<Guid>();
            cancel = false;

            // With nothing selected the method returns false and leaves cancel false.
            var selected = Document.Objects.GetSelectedObjects(false, false).ToArray();
            if (selected.Length == 0)
                return false;

            ArrayCurveAdvancedUserData ud = null;
            RhinoObject selectedObj = null;
            var sawArrayCurveItem = false;
            foreach (var obj in selected)
            {
                var candidate = ArrayCurveAdvancedUserData.TryGet(obj);
                if (candidate == null) continue;
                sawArrayCurveItem = true;
                // Accept objects whose SelfId is unset or matches their own id.
                if (candidate.SelfId == Guid.Empty || candidate.SelfId == obj.Id)
                {
                    ud = candidate;
                    selectedObj = obj;
                    break;
                }
            }
            if (ud == null || selectedObj == null)
            {
                // cancel becomes true only when array items were selected but none qualified; a
                // selection without any array items simply returns false.
                cancel = sawArrayCurveItem;
                return false;
            }

            // Unreadable parameters or an unresolvable drive curve abort with cancel set.
            // m_applying_edits has not been raised yet on these paths.
            var parameters = ArrayCurveAdvancedParametersJson.Deserialize(ud.ParametersJson);
            if (parameters == null)
            {
                cancel = true;
                return false;
            }

            var driveRef = new DriveReference(ud.CurveId, DriveReference.DecodeComponents(ud.CurveComponentsEncoded));
            var curve = driveRef.ResolveCurve(Document);
            if (curve == null)
            {
                cancel = true;
                return false;
            }

            // Stays true while the curve and session properties are assigned. It is cleared only
            // just before OnParametersChanged, which recomputes once with the full restored state.
            m_applying_edits = true;
            TargetCurve = curve;
            CurveId = ud.CurveId;
            CurveComponents = driveRef.Components;
            m_edit_entry_parameters = parameters;
            ApplySessionFromUserData(ud, parameters);

            instanceId = ud.CommandInstance;
            // Keyed by (source object id, member index) so each array member's attributes can be
            // reapplied to the matching item later.
            m_preserved_attributes = new Dictionary<(Guid source, int slice), ObjectAttributes>();
            // Per-source-object cache of attributes so each source is looked up only once.
            var sourceAttributeCache = new Dictionary<Guid, ObjectAttributes>();
            // Each pass overwrites m_attributes, so after the loop it holds a copy of the last
            // enumerated object's attributes.
            foreach (var objRef in Document.Objects.GetSelectedObjects(true, false))
            {
                m_attributes = objRef.Attributes.Duplicate();
                var itemUd = ArrayCurveAdvancedUserData.TryGet(objRef);
                if (itemUd != null && itemUd.CommandInstance == instanceId)
                {
                    if (itemUd.MemberIndex >= 0)
                    {
                        ObjectAttributes sourceAttrs;
                        // Lookups are cached, including null results for empty or missing sources,
                        // so each source id is resolved at most once.
                        if (!sourceAttributeCache.TryGetValue(itemUd.SourceObjectId, out sourceAttrs))
                        {
                            sourceAttrs = (itemUd.SourceObjectId != Guid.Empty
                                ? Document.Objects.FindId(itemUd.SourceObjectId)?.Attributes
                                : null);
                            sourceAttributeCache[itemUd.SourceObjectId] = sourceAttrs;
                        }

                        m_preserved_attributes[(itemUd.SourceObjectId, itemUd.MemberIndex)] =
                            ResolveEditAttributes(objRef.Attributes, itemUd, sourceAttrs);
                    }
                    // Members of this instance are recorded in hiddenIds even if they were already
                    // hidden or have a negative member index.
                    if (!objRef.IsHidden)
                        Document.Objects.Hide(objRef, true);
                    hiddenIds.Add(objRef.Id);
                }
            }

            // Re-enables the preview conduit, then recomputes the preview, builds the grips,
            // clears the selection and redraws, in that order.
            if (!Conduit.Enabled)
                Conduit.Enabled = true;

            m_applying_edits = false;
            OnParametersChanged();
            CreateGrips();
            Document.Objects.UnselectAll();
            Document.Views.Redraw();
            return true;
        }

        public void ShowObjectsById(IEnumerable<Guid> ids)
        {
            // A null list does nothing. Ids that no longer exist are skipped, and only hidden
            // objects are shown, with a single redraw at the end.
            if (ids is null) return;
            foreach (var id in ids)
            {
                var obj = Document.Objects.FindId(id);
                if (obj is not null && obj.IsHidden)
                    Document.Objects.Show(obj, true);
            }
            Document.Views.Redraw();
        }

        public void DeleteObjectsById(IEnumerable<Guid> ids)
        {
            if (ids is null) return;
            // Redraw is suspended for the whole batch and restored before the single final redraw.
            Document.Views.RedrawEnabled = false;
            foreach (var id in ids)
            {
                var obj = Document.Objects.FindId(id);
                if (obj is not null)
                {
                    // Each found object is shown before it is deleted, so objects hidden on
                    // entering edit mode are removed as well.
                    Document.Objects.Show(obj, true);
                    Document.Objects.Delete(obj.Id, true);
                }
            }
            Document.Views.RedrawEnabled = true;
            Document.Views.Redraw();
        }

        /// <summary>
        /// If a target curve is already set (TargetCurve + CurveId), applies the live array to
        /// additional curves. Otherwise copies an existing array.
        /// </summary>
        public void Match()
        {
            // A live array needs both the curve geometry and its id; otherwise an existing array
            // is copied instead.
            if (TargetCurve != null && CurveId != Guid.Empty)
            {
                MatchToAdditionalCurves();
                return;
            }

            MatchFromExistingArray();
        }

        /// <summary>
        /// Iterative add/remove over curves or edges; mutates <see cref="AdditionalTargetDrives"/>.
        /// Starts in Add mode; the auto-chain toggle persists across successive Match calls.
        /// </summary>
        private void MatchToAdditionalCurves()
        {
            var removeMode = false;
            while (true)
            {
                // A fresh GetObject is built on every pass so the prompt and the Add/Remove option
                // label match the current mode.
                var getObj = new Rhino.Input.Custom.GetObject();
                ConfigureDrivePathPick(getObj);
                getObj.GroupSelect = false;

                // Preselection is disabled, so only picks made at this prompt count. Pressing
                // Enter returns nothing, which ends the loop.
                getObj.EnablePreSelect(false, true);
                getObj.AcceptNothing(true);

                getObj.SetCommandPrompt(removeMode
                    ? Rhino.UI.Localization.LocalizeString("Select curves or edges to remove. Press Enter when done", 4054)
                    : Rhino.UI.Localization.LocalizeString("Select additional curves or edges to apply this array to. Press Enter when done", 4055));
                var autoChainOpt = AddAutoChainToggle(getObj);
                var modeSwitchIdx = getObj.AddOption(
                    removeMode ? Rhino.UI.Localization.LocalizeString("Add", 4056) : Rhino.UI.Localization.LocalizeString("Remove", 4057));

                // A minimum of 1 and a maximum of 0 allow any number of objects per batch.
                var rc = getObj.GetMultiple(1, 0);
                Document.Objects.UnselectAll();
                Document.Views.Redraw();

                if (rc == GetResult.Option)
                {
                    // The auto-chain value is stored in a static field, so it persists into later
                    // Match calls and into BuildDrive below.
                    s_auto_chain = autoChainOpt.CurrentValue;
                    if (getObj.OptionIndex() == modeSwitchIdx)
                        removeMode = !removeMode;
                    continue;
                }

                // Enter, Escape or any other non-object result ends the loop.
                if (rc != GetResult.Object)
                    break;

                var picked = new List<DriveReference>();
                for (int i = 0; i < getObj.ObjectCount; i++)
                {
                    var objRef = getObj.Object(i);
                    // Picks that don't resolve to a drive curve are silently dropped.
                    if (DriveReference.ResolveDriveCurve(objRef) is null) continue;
                    picked.Add(BuildDrive(objRef, s_auto_chain, Document));
                }

                if (!removeMode)
                {
                    // Add mode: exit after one pick-batch.
                    AddAdditionalTargetDrives(picked);
                    break;
                }

                // Remove mode: strip the picked entries, switch back to Add and stay in the loop.
                RemoveAdditionalTargetDrives(picked);
                removeMode = false;
            }

            // The reported count adds one for the primary target curve to the additional drives.
            RhinoApp.WriteLine(string.Format(
                Rhino.UI.Localization.LocalizeString("Array now applies to {0} curve(s).", 4058),
                1 + AdditionalTargetDrives.Count));
        }
    }
}
