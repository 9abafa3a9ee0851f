/*
 * Lets the user change the pattern base point and pattern rotation of one or more hatches, using a
 * diamond grip for the base point and a circular dial grip for the rotation. The command gathers
 * hatches, records their original values, then runs a GetOption loop. Grip drags and double-clicks
 * write to local variables captured by lambdas and call TimeoutActiveGet, so the loop wakes with a
 * Timeout result and applies the new values to every hatch. Enter or exiting Rhino keeps the
 * edits; any other ending restores the recorded values. Both grips read the shared base point, so
 * the rotation dial recenters when the base moves.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using Eto.Forms;
using Command = Rhino.Commands.Command;
using Rhino;
using Rhino.Commands;
using Rhino.DocObjects;
using Rhino.Geometry;
using Rhino.Input;
using Rhino.Input.Custom;
using Rhino.UI;
using Rhino.Display;

namespace Commands.Commands;

/// <summary>
/// Rhino command whose per-run state lives in RunCommand's locals, which the nested grip classes
/// reach only through the delegates passed to them.
/// </summary>
public class SetHatchBaseAndRotationCommand : Command
{
    public override string EnglishName => "SetHatchBaseAndRotation";

    /// <summary>
    /// Returns Success after committing changes. Returns Cancel when no hatch is chosen or the user
    /// backs out, after undoing the live edits. Returns Failure when the first hatch has no
    /// geometry, or when no selected hatch has geometry.
    /// </summary>
    protected override Result RunCommand(RhinoDoc doc, RunMode mode)
    {
        // Preselected hatches are used as they are; the prompt below runs only when none are
        // selected.
        var selected = doc.Objects.GetObjectsByType<HatchObject>(
            new ObjectEnumeratorSettings { SelectedObjectsFilter = true }).ToArray();

        if (selected.Length == 0)
        {
            var go = new GetObject();
            go.SetCommandPrompt(Localization.LocalizeString("Select hatches", 3356));
            go.GeometryFilter = ObjectType.Hatch;
            // GetMultiple(1, 0) requires at least one hatch and sets no upper limit.
            go.GetMultiple(1, 0);
            if (go.Result() != GetResult.Object)
            {
                return Result.Cancel;
            }

            // Anything that is not a HatchObject is dropped; an empty result cancels the command.
            selected = go.Objects().Select(o => o.Object() as HatchObject).Where(h => h != null).ToArray();
            if (selected.Length == 0)
            {
                return Result.Cancel;
            }
        }

        // The first hatch supplies the plane the base point is projected onto, and the starting
        // base and rotation shown by the grips. The other hatches take on these values as soon as
        // anything is applied.
        var reference = selected[0];
        if (reference.HatchGeometry == null)
        {
            return Result.Failure;
        }

        var plane = reference.HatchGeometry.Plane;

        // Snapshot of each hatch's id, base point and rotation in radians. It is used to restore
        // the hatches on cancel and to skip unchanged hatches on commit.
        var original_state = selected
            .Where(h => h.HatchGeometry != null)
            .Select(h => (h.Id, h.HatchGeometry.BasePoint, h.HatchGeometry.PatternRotation))
            .ToArray();

        if (original_state.Length == 0)
        {
            return Result.Failure;
        }

        var current_base = reference.HatchGeometry.BasePoint;
        // The working rotation is kept in degrees and converted back to radians whenever it is
        // written to a hatch.
        var current_rotation_deg = RhinoMath.ToDegrees(reference.HatchGeometry.PatternRotation);

        // Set by a grip double-click. After the Get times out, the loop reads these flags to
        // choose between opening a point or number prompt and simply applying a drag.
        var base_getpoint_requested = false;
        var rotation_getnumber_requested = false;

        // Declared before the base grip so the base grip's setter can move the dial along with it;
        // it is null only until the dial is created below.
        HatchRotationGrip rotation_grip = null;

        var base_grip = new HatchBasePointGrip(doc, plane,
            () => current_base,
            pt =>
            {
                // Dragging the base recenters the rotation dial on the new point.
                current_base = pt;
                rotation_grip?.UpdateGripLocation();
            },
            () =>
            {
                // A double-click on the base grip asks for a typed point; the timeout makes the
                // pending Get return so the loop can prompt for it.
                base_getpoint_requested = true;
                doc.TimeoutActiveGet();
            });

        // Union of all selected hatches' boxes. The dial radius reaches the corner farthest from
        // the base point, and the tick density scales with the box diagonal.
        var hatch_bbox = ComputeHatchBoundingBox(selected);

        // The dial reads the shared base and rotation, writes the rotation back, and requests the
        // number prompt through the flag and timeout.
        rotation_grip = new HatchRotationGrip(doc, plane,
            () => current_base,
            () => current_rotation_deg,
            deg => current_rotation_deg = deg,
            () =>
            {
                rotation_getnumber_requested = true;
                doc.TimeoutActiveGet();
            },
            hatch_bbox, doc.ModelAngleToleranceDegrees);

        // The grips are live only while added to the view user interface, and they are removed
        // again before the command returns.
        doc.ViewUserInterface.Add(base_grip);
        doc.ViewUserInterface.Add(rotation_grip);
        doc.Views.Redraw();

        var go_opts = new GetOption();
        // With AcceptNothing, pressing Enter ends the Get with GetResult.Nothing, which the code
        // after the loop treats as accepting the edits.
        go_opts.AcceptEnterWhenDone(true);
        go_opts.AcceptNothing(true);

        var accepted = false;
        GetResult res;

        while (true)
        {
            // Options are cleared and re-added on every pass, so their indices are fresh for the
            // OptionIndex comparisons below.
            go_opts.ClearCommandOptions();
            go_opts.SetCommandPrompt(Localization.LocalizeString("Set Hatch Base or Rotation", 3357));

            var opt_point_index = go_opts.AddOption(Localization.LocalizeString("Point", 3358));
            var opt_degree_index = go_opts.AddOption(Localization.LocalizeString("Degree", 3378));

            res = go_opts.Get();

            // A Timeout comes from a grip calling TimeoutActiveGet, either after a double-click (a
            // flag is set) or during a drag (no flag is set).
            if (res == GetResult.Timeout)
            {
                if (base_getpoint_requested)
                {
                    base_getpoint_requested = false;

                    // The grips are hidden while the point is picked and shown again afterwards,
                    // whether or not a point was given.
                    doc.ViewUserInterface.Remove(base_grip);
                    doc.ViewUserInterface.Remove(rotation_grip);
                    doc.Views.Redraw();

                    var gp = new GetPoint();
                    gp.EnableSnapToCurves(true);
                    gp.PermitObjectSnap(true);
                    gp.SetCommandPrompt(Localization.LocalizeString("Set base point location", 3382));
                    gp.SetBasePoint(current_base, true);
                    if (gp.Get() == GetResult.Point)
                    {
                        // The picked point is projected onto the reference hatch plane, so the
                        // base stays in that plane, and is then written to all selected hatches.
                        current_base = ProjectOntoPlane(plane, gp.Point());
                        ApplyToHatches(doc, selected, current_base, current_rotation_deg);
                    }

                    // The grips resync even when the pick was cancelled, because UpdateLocation
                    // reads current_base either way.
                    base_grip.UpdateLocation();
                    rotation_grip.UpdateGripLocation();

                    doc.ViewUserInterface.Add(base_grip);
                    doc.ViewUserInterface.Add(rotation_grip);
                    doc.Views.Redraw();
                }
                else if (rotation_getnumber_requested)
                {
                    rotation_getnumber_requested = false;

                    var gn = new GetNumber();
                    gn.SetCommandPrompt(Localization.LocalizeString("Rotation angle", 3383));
                    gn.SetDefaultNumber(current_rotation_deg);

                    if (gn.Get() == GetResult.Number)
                    {
                        // C# % keeps the sign of the dividend, so negative results need +360 to
                        // land in [0, 360). For example, -30 gives -30 then 330, and 370 gives 10.
                        double deg = gn.Number() % 360.0;
                        if (deg < 0)
                        {
                            deg += 360.0;
                        }

                        current_rotation_deg = deg;
                        ApplyToHatches(doc, selected, current_base, current_rotation_deg);
                        rotation_grip.UpdateGripLocation();
                    }

                    doc.Views.Redraw();
                }
                else
                {
                    // No flag means a drag moved a grip: the values the grip wrote are pushed to
                    // every hatch, and both grips resync.
                    ApplyToHatches(doc, selected, current_base, current_rotation_deg);
                    base_grip.UpdateLocation();
                    rotation_grip.UpdateGripLocation();
                    doc.Views.Redraw();
                }
            }
            else if (res == GetResult.Option && go_opts.OptionIndex() == opt_point_index)
            {
                // The Point option works like a double-click on the base grip, except that the
                // grips stay visible while picking.
                var gp = new GetPoint();
                gp.EnableSnapToCurves(true);
                gp.PermitObjectSnap(true);
                gp.SetCommandPrompt(Localization.LocalizeString("Set base point location", 3384));
                gp.SetBasePoint(current_base, true);

                if (gp.Get() == GetResult.Point)
                {
                    current_base = ProjectOntoPlane(plane, gp.Point());
                    ApplyToHatches(doc, selected, current_base, current_rotation_deg);
                    base_grip.UpdateLocation();
                    rotation_grip.UpdateGripLocation();
                }
            }
            else if (res == GetResult.Option && go_opts.OptionIndex() == opt_degree_index)
            {
                var gn = new GetNumber();
                gn.SetCommandPrompt(Localization.LocalizeString("Rotation angle", 3385));
                gn.SetDefaultNumber(current_rotation_deg);

                if (gn.Get() == GetResult.Number)
                {
                    // Uses the same normalization as the double-click path; a cancelled number
                    // prompt leaves the rotation unchanged.
                    double deg = gn.Number() % 360.0;
                    if (deg < 0)
                    {
                        deg += 360.0;
                    }

                    current_rotation_deg = deg;
                    ApplyToHatches(doc, selected, current_base, current_rotation_deg);
                    rotation_grip.UpdateGripLocation();
                }
            }
            else
            {
                // Any other result, such as Nothing, Cancel or ExitRhino, ends the loop; res keeps
                // that result for the accept test below.
                break;
            }
        }

        // Only Enter (Nothing) and ExitRhino keep the edits; Escape and every other result fall
        // through to the restore below.
        if (res == GetResult.Nothing || res == GetResult.ExitRhino)
        {
            accepted = true;
        }

        doc.ViewUserInterface.Remove(base_grip);
        doc.ViewUserInterface.Remove(rotation_grip);
        doc.Views.Redraw();

        if (!accepted)
        {
            // The edits were already written live by ApplyToHatches, so cancelling replaces each
            // hatch again with its recorded base and rotation. Hatches no longer found by id are
            // skipped.
            foreach (var orig in original_state)
            {
                var obj = doc.Objects.FindId(orig.Id) as HatchObject;
                if (obj == null)
                {
                    continue;
                }

                if (!(obj.HatchGeometry.Duplicate() is Hatch dup))
                {
                    continue;
                }

                dup.BasePoint = orig.BasePoint;
                dup.PatternRotation = orig.PatternRotation;

                var obj_ref = new ObjRef(doc, obj.Id);
                // Copy history on replace is switched on just for this Replace and off right
                // after, following the same pattern as ApplyToHatches.
                obj_ref.Object()?.SetCopyHistoryOnReplace(true);
                doc.Objects.Replace(obj_ref, dup);
                obj_ref.Object()?.SetCopyHistoryOnReplace(false);
            }

            doc.Views.Redraw();
            return Result.Cancel;
        }

        // The final Replace writes the current values once more. Hatches whose values match their
        // snapshot within ZeroTolerance are left untouched.
        foreach (var h in selected)
        {
            // When no snapshot matches, FirstOrDefault returns a default tuple. Comparing Item1
            // with the hatch id first keeps that case from counting as unchanged.
            var orig = original_state.FirstOrDefault(s => s.Item1 == h.Id);
            if (orig.Item1 == h.Id && orig.Item2.EpsilonEquals(current_base, RhinoMath.ZeroTolerance) && RhinoMath.EpsilonEquals(orig.Item3, RhinoMath.ToRadians(current_rotation_deg), RhinoMath.ZeroTolerance))
            {
                continue;
            }

            if (!(h.HatchGeometry.Duplicate() is Hatch final))
            {
                continue;
            }

            final.BasePoint = current_base;
            final.PatternRotation = RhinoMath.ToRadians(current_rotation_deg);

            var final_ref = new ObjRef(doc, h.Id);
            // Copy history on replace is turned on only for hatches that have no hatch among their
            // history parents; for the others, the Replace runs with it off.
            if (!HasHatchHistoryParent(doc, final_ref.Object()))
            {
                final_ref.Object()?.SetCopyHistoryOnReplace(true);
            }

            doc.Objects.Replace(final_ref, final);
            final_ref.Object()?.SetCopyHistoryOnReplace(false);
        }

        doc.Views.Redraw();
        return Result.Success;
    }

    /// <summary>
    /// True when any history parent id of obj resolves to a HatchObject in the document. False for
    /// null, and for objects whose parents are missing or are not hatches.
    /// </summary>
    private static bool HasHatchHistoryParent(RhinoDoc doc, RhinoObject obj)
    {
        if (obj == null)
        {
            return false;
        }

        return obj.HistoryParents().Any(id => doc.Objects.FindId(id) is HatchObject);
    }

    /// <summary>
    /// Returns the closest point on the plane, or the point unchanged when the plane is invalid.
    /// </summary>
    private static Point3d ProjectOntoPlane(Plane plane, Point3d pt)
    {
        if (!plane.IsValid)
        {
            return pt;
        }

        return plane.ClosestPoint(pt);
    }

    /// <summary>
    /// Starts from BoundingBox.Unset and unions each hatch's accurate box (GetBoundingBox(true)).
    /// If nothing is added, the result stays unset, and the dial then falls back to its minimum
    /// radius.
    /// </summary>
    private static BoundingBox ComputeHatchBoundingBox(HatchObject[] hatches)
    {
        var bbox = BoundingBox.Unset;
        foreach (var h in hatches)
        {
            bbox.Union(h.HatchGeometry.GetBoundingBox(true));
        }

        return bbox;
    }

    /// <summary>
    /// Writes the same base point and rotation to every hatch by duplicating its geometry, editing
    /// the copy and replacing the document object. Hatches whose geometry does not duplicate as a
    /// Hatch are skipped. Redraws once after the loop. It runs on every drag timeout, so a single
    /// drag replaces each hatch many times.
    /// </summary>
    private static void ApplyToHatches(RhinoDoc doc, HatchObject[] hatches, Point3d basePoint, double rotationDeg)
    {
        foreach (var h in hatches)
        {
            if (!(h.HatchGeometry.Duplicate() is Hatch dup))
            {
                continue;
            }

            dup.BasePoint = basePoint;
            dup.PatternRotation = RhinoMath.ToRadians(rotationDeg);

            var objRef = new ObjRef(doc, h.Id);
            objRef.Object()?.SetCopyHistoryOnReplace(true);
            doc.Objects.Replace(objRef, dup);
            objRef.Object()?.SetCopyHistoryOnReplace(false);
        }

        doc.Views.Redraw();
    }

    /// <summary>
    /// Diamond grip for the base point. Its own state is only the drag and hover flags: its
    /// location comes from the getter, drags go to the setter, and a double-click triggers the
    /// point prompt request.
    /// </summary>
    private sealed class HatchBasePointGrip : GripUserInterfaceObject
    {
        private readonly RhinoDoc m_doc;
        private readonly Plane m_plane;
        private readonly Func<Point3d> m_get_base;
        private readonly Action<Point3d> m_set_base;
        private readonly Action m_request_getpoint;
        private bool m_dragging;
        private bool m_mouse_over;

        /// <summary>
        /// The grip starts at the origin and is moved to the real base by UpdateLocation at the end
        /// of the constructor.
        /// </summary>
        public HatchBasePointGrip(RhinoDoc doc, Plane plane, Func<Point3d> getBase, Action<Point3d> setBase, Action requestGetPoint)
            : base(Point3d.Origin)
        {
            m_doc = doc;
            m_plane = plane;
            m_get_base = getBase;
            m_set_base = setBase;
            m_request_getpoint = requestGetPoint;
            GripColor = ApplicationSettings.AppearanceSettings.CrosshairColor;
            GripFillColor = ApplicationSettings.AppearanceSettings.CrosshairColor;
            GripRadius = 4;
            GripShape = GripUserInterfaceObjectShape.Diamond;
            UpdateLocation();
        }

        public void UpdateLocation()
        {
            // Skipped while dragging, so only OnDrag moves the grip during a drag; OnMouseUp
            // clears the flag and then resyncs.
            if (m_dragging) return;
            GripLocation = m_get_base();
        }

        protected override void OnDrag(Point3d newLocation, MouseState mouse)
        {
            m_dragging = true;
            // The drag point is projected onto the hatch plane (unless the plane is invalid)
            // before being stored, so the base stays in that plane. TimeoutActiveGet then wakes
            // the command loop, which applies the new base.
            var projected = m_plane.IsValid ? m_plane.ClosestPoint(newLocation) : newLocation;
            GripLocation = projected;
            m_set_base(projected);
            m_doc.TimeoutActiveGet();
            base.OnDrag(projected, mouse);
        }

        protected override void OnMouseUp(MouseState mouse)
        {
            m_dragging = false;
            UpdateLocation();
            m_doc.Views.Redraw();
            base.OnMouseUp(mouse);
        }

        protected override void OnMouseDoubleClick(MouseState mouse)
        {
            m_request_getpoint();
            base.OnMouseDoubleClick(mouse);
        }

        /// <summary>
        /// Redraws only when the hover state flips, so OnDraw can switch between the plain diamond
        /// and the crosshair with coordinates without redrawing on every mouse move.
        /// </summary>
        protected override bool IsMouseOver(MouseState mouse)
        {
            var is_over = base.IsMouseOver(mouse);
            if (is_over != m_mouse_over)
            {
                m_mouse_over = is_over;
                m_doc.Views.Redraw();
            }

            return is_over;
        }

        protected override void OnDraw(DrawEventArgs args)
        {
            // An idle grip draws only the diamond; hovering or dragging adds crosshair tails and a
            // coordinate dot.
            bool active = m_mouse_over || m_dragging;
            if (!active)
            {
                base.OnDraw(args);
                return;
            }

            var viewport = args.Display.Viewport;
            // A fixed pixel offset is turned into a world length. The point GripRadius + 4 pixels
            // (8 pixels) to the right of the grip on screen is mapped back to world, and its
            // distance from the grip becomes the crosshair half-length.
            var screen_to_world = viewport.GetTransform(CoordinateSystem.Screen, CoordinateSystem.World);
            var world_to_screen = viewport.GetTransform(CoordinateSystem.World, CoordinateSystem.Screen);

            var loc_screen = new Point3d(GripLocation);
            loc_screen.Transform(world_to_screen);
            var cross_end_world = new Point3d(loc_screen.X + GripRadius + 4, loc_screen.Y, loc_screen.Z);
            cross_end_world.Transform(screen_to_world);
            var cross_half = (cross_end_world - GripLocation).Length;
            // Each plane axis gets tails on both sides, running from cross_half out to 1.75 ×
            // cross_half, which leaves a gap around the diamond.
            var tail_extension = cross_half * 0.75;
            var cross_axes = new[] { m_plane.XAxis, m_plane.YAxis };
            foreach (var axis in cross_axes)
            {
                var end_pos = GripLocation + axis * cross_half;
                var end_neg = GripLocation - axis * cross_half;
                var far_pos = GripLocation + axis * (cross_half + tail_extension);
                var far_neg = GripLocation - axis * (cross_half + tail_extension);
                args.Display.DrawLine(end_pos, far_pos, GripColor, 1);
                args.Display.DrawLine(end_neg, far_neg, GripColor, 1);
            }

            var coord_loc_screen = new Point3d(GripLocation);
            coord_loc_screen.Transform(world_to_screen);
            // Screen Y grows downward, so subtracting 20 places the coordinate dot 20 pixels above
            // the grip.
            coord_loc_screen.Y -= 20;
            var coord_world = new Point3d(coord_loc_screen);
            coord_world.Transform(screen_to_world);

            var style = args.RhinoDoc.DimStyles.Current;
            // Coordinates are formatted in page units when a layout is active and in model units
            // otherwise, using the current dimension style.
            var unit = args.RhinoDoc.ActiveSpace == ActiveSpace.PageSpace
                ? args.RhinoDoc.PageUnitSystem
                : args.RhinoDoc.ModelUnitSystem;
            var sx = Localization.FormatDistanceAndTolerance(GripLocation.X, unit, style, false);
            var sy = Localization.FormatDistanceAndTolerance(GripLocation.Y, unit, style, false);
            var sz = Localization.FormatDistanceAndTolerance(GripLocation.Z, unit, style, false);
            args.Display.DrawDot(coord_world, string.Format(Localization.LocalizeString("X: {0}  Y: {1}  Z: {2}", 3401), sx, sy, sz), System.Drawing.Color.FromArgb(50, 50, 50), System.Drawing.Color.White);

            base.OnDraw(args);
        }
    }

    /// <summary>
    /// Dial grip for the pattern rotation: a circle around the base point, with the grip at the
    /// current angle measured from the hatch plane's X axis about its normal. It reads the base and
    /// rotation through getters, writes the angle through a setter, and wakes the command loop the
    /// same way the base grip does.
    /// </summary>
    private sealed class HatchRotationGrip : GripUserInterfaceObject
    {
        /// <summary>
        /// Lower bound on the dial radius, used when the box is invalid or all its corners lie
        /// within one unit of the base.
        /// </summary>
        private const double MinRadius = 1.0;
        private readonly RhinoDoc m_doc;
        private readonly Func<Point3d> m_get_anchor;
        private readonly Func<double> m_get_rotation_deg;
        private readonly Action<double> m_set_rotation_deg;
        private readonly Action m_request_getnumber;
        private readonly BoundingBox m_hatch_bbox;

        private Point3d m_anchor;
        private Plane m_plane;
        private Circle m_circle;
        private double m_radius;
        /// <summary>
        /// m_u0 is the zero-degree direction and m_axis_n the rotation axis; both are unit vectors
        /// fixed at construction.
        /// </summary>
        private Vector3d m_u0;
        private Vector3d m_axis_n;
        private bool m_dragging;
        private bool m_mouse_over;
        /// <summary>
        /// Drag bookkeeping in radians: the start angle, the signed accumulated sweep, and the
        /// previous angle used to unwrap that sweep.
        /// </summary>
        private double m_drag_start_angle;
        private double m_drag_sweep_angle;
        private double m_drag_prev_angle;
        /// <summary>
        /// Current tick spacing in degrees. OnDraw recomputes it from the zoom level, and OnDrag
        /// reuses it as the Shift snap step, so snapping follows the most recently drawn ticks.
        /// </summary>
        private double m_tick_step = 5;
        private double m_angle_tolerance_deg = 0.01;

        public HatchRotationGrip(RhinoDoc doc, Plane hatchPlane, Func<Point3d> getAnchor, Func<double> getRotationDeg, Action<double> setRotationDeg, Action requestGetNumber, BoundingBox hatchBBox, double angleToleranceDegrees)
            : base(Point3d.Origin)
        {
            m_doc = doc;
            m_get_anchor = getAnchor;
            m_get_rotation_deg = getRotationDeg;
            m_set_rotation_deg = setRotationDeg;
            m_request_getnumber = requestGetNumber;
            m_hatch_bbox = hatchBBox;
            m_angle_tolerance_deg = angleToleranceDegrees;
            // An invalid plane falls back to world Z and X; vectors that fail to unitize fall back
            // as well.
            m_axis_n = hatchPlane.IsValid ? hatchPlane.ZAxis : Vector3d.ZAxis;
            m_u0 = hatchPlane.IsValid ? hatchPlane.XAxis : Vector3d.XAxis;
            if (!m_axis_n.Unitize()) m_axis_n = Vector3d.ZAxis;
            if (!m_u0.Unitize()) m_u0 = Vector3d.XAxis;
            GripRadius = 4;
            GripShape = GripUserInterfaceObjectShape.Diamond;
            UpdateGripLocation();
        }

        public void UpdateGripLocation()
        {
            if (m_dragging) return;
            m_anchor = m_get_anchor();
            // Normal × zero direction gives the dial plane's Y axis. For world Z and X this is
            // world Y, so angles grow counterclockwise when seen from the normal.
            var tangent = Vector3d.CrossProduct(m_axis_n, m_u0);
            if (!tangent.Unitize())
            {
                tangent = Vector3d.YAxis;
            }

            m_plane = new Plane(m_anchor, m_u0, tangent);
            // The radius is the largest distance from the base to any box corner, but at least
            // MinRadius, so the dial encloses every selected hatch. For example, a base at one
            // corner of a 4×3 box gives radius 5.
            m_radius = MinRadius;
            if (m_hatch_bbox.IsValid)
            {
                foreach (var corner in m_hatch_bbox.GetCorners())
                {
                    m_radius = Math.Max(m_radius, corner.DistanceTo(m_anchor));
                }
            }

            m_circle = new Circle(m_plane, m_radius);
            // The grip is constrained to the rebuilt circle, which follows the base point.
            Constrain(m_circle);
            var color = AxisColor(m_axis_n);
            GripColor = color;
            GripFillColor = color;
            // The grip sits at anchor + radius × (u0 rotated by the rotation about the normal).
            // For 90° with u0 = X and normal = Z, that is anchor + radius × Y.
            var radians = RhinoMath.ToRadians(m_get_rotation_deg());
            var rot = m_u0;
            rot.Transform(Transform.Rotation(radians, m_axis_n, Point3d.Origin));
            if (!rot.Unitize())
            {
                rot = m_u0;
            }
            GripLocation = m_anchor + rot * m_radius;
        }

        /// <summary>
        /// Picks the widget color of the world axis the normal is most aligned with, comparing
        /// absolute dot products; ties favor X over Y over Z. A hatch in the world XY plane (normal
        /// Z) gets the W axis color.
        /// </summary>
        private static System.Drawing.Color AxisColor(Vector3d axis)
        {
            var ax = Math.Abs(axis * Vector3d.XAxis);
            var ay = Math.Abs(axis * Vector3d.YAxis);
            var az = Math.Abs(axis * Vector3d.ZAxis);
            if (ax >= ay && ax >= az) return ApplicationSettings.AppearanceSettings.GetWidgetColor(ApplicationSettings.WidgetColor.UAxisColor);
            if (ay >= ax && ay >= az) return ApplicationSettings.AppearanceSettings.GetWidgetColor(ApplicationSettings.WidgetColor.VAxisColor);
            return ApplicationSettings.AppearanceSettings.GetWidgetColor(ApplicationSettings.WidgetColor.WAxisColor);
        }

        protected override void OnDrag(Point3d newLocation, MouseState mouse)
        {
            // The first drag event of a gesture records the starting rotation; m_dragging stays
            // true until OnMouseUp.
            if (!m_dragging)
            {
                m_dragging = true;
                m_drag_start_angle = RhinoMath.ToRadians(m_get_rotation_deg());
                m_drag_prev_angle = m_drag_start_angle;
                m_drag_sweep_angle = 0.0;
            }

            // The drag point is projected into the dial plane, taken relative to the base, and
            // stripped of any normal component before its angle is measured. A degenerate vector,
            // such as a drag exactly at the base, reads as 0°.
            var v = m_plane.ClosestPoint(newLocation) - m_anchor;
            v -= v * m_axis_n * m_axis_n;
            if (!v.Unitize())
            {
                v = m_u0;
            }

            // Atan2 of the Y and X components gives -180 to 180; the modulo and +360 map that to
            // [0, 360).
            var deg = RhinoMath.ToDegrees(Math.Atan2(v * m_plane.YAxis, v * m_u0)) % 360.0;
            if (deg < 0) deg += 360.0;
            // Holding Shift snaps to the current tick step. With step 5, 37.4 rounds to 35, and
            // 358 rounds to 360, which wraps to 0.
            if ((Keyboard.Modifiers & Keys.Shift) != 0)
            {
                var step = m_tick_step > 0 ? m_tick_step : 5;
                deg = (Math.Round(deg / step) * step) % 360.0;
                if (deg < 0) deg += 360.0;
            }
            m_set_rotation_deg(deg);

            var new_radians = RhinoMath.ToRadians(deg);
            // The change from the previous angle is unwrapped to [-π, π], so crossing 0° counts as
            // a small step. Going from 350° to 10° is about -340° before unwrapping and +20°
            // after.
            var delta = new_radians - m_drag_prev_angle;
            while (delta > Math.PI) delta -= 2.0 * Math.PI;
            while (delta < -Math.PI) delta += 2.0 * Math.PI;
            m_drag_sweep_angle += delta;
            m_drag_prev_angle = new_radians;

            // After a full turn in either direction, the sweep restarts from the current angle, so
            // the drawn sweep stays within one revolution.
            if (Math.Abs(m_drag_sweep_angle) >= 2.0 * Math.PI)
            {
                m_drag_start_angle = new_radians;
                m_drag_sweep_angle = 0.0;
            }
            var radians = RhinoMath.ToRadians(deg);
            var rot = m_u0;
            rot.Transform(Transform.Rotation(radians, m_axis_n, Point3d.Origin));
            if (!rot.Unitize())
            {
                rot = m_u0;
            }
            GripLocation = m_anchor + rot * m_radius;
            m_doc.TimeoutActiveGet();
        }

        protected override void OnMouseUp(MouseState mouse)
        {
            // Clearing the flag before UpdateGripLocation lets that call resync, placing the grip
            // at the stored rotation on the dial.
            m_dragging = false;
            UpdateGripLocation();
            base.OnMouseUp(mouse);
        }

        protected override void OnMouseDoubleClick(MouseState mouse)
        {
            m_request_getnumber();
            base.OnMouseDoubleClick(mouse);
        }

        protected override bool IsMouseOver(MouseState mouse)
        {
            var is_over = base.IsMouseOver(mouse);
            if (is_over != m_mouse_over)
            {
                m_mouse_over = is_over;
                m_doc.Views.Redraw();
            }

            return is_over;
        }

        protected override void OnDraw(DrawEventArgs args)
        {
            var loc = GripLocation;
            // Nothing is drawn until the grip has a valid location.
            if (!loc.IsValid)
            {
                return;
            }

            var crossColor = ApplicationSettings.AppearanceSettings.CrosshairColor;
            // The circle and ticks are more opaque (alpha 140 instead of 90) while the grip is
            // hovered or dragged.
            var cA = (m_mouse_over || m_dragging) ? 140 : 90;
            var circleColor = System.Drawing.Color.FromArgb(cA, crossColor.R, crossColor.G, crossColor.B);

            args.Display.DrawCircle(m_circle, circleColor, 1);

            var xform = args.Display.Viewport.GetTransform(CoordinateSystem.World, CoordinateSystem.Screen);

            // Pixel length of one world unit along the camera's right direction at the base point;
            // it converts world sizes into screen spacing below.
            var screenRight = args.Display.Viewport.CameraX;
            if (!screenRight.Unitize()) screenRight = Vector3d.XAxis;

            var anchorScreen = new Point3d(m_anchor);
            anchorScreen.Transform(xform);
            var rightScreen = new Point3d(m_anchor + screenRight);
            rightScreen.Transform(xform);
            var anchorPixel = new Point2d(anchorScreen.X, anchorScreen.Y);
            var rightPixel = new Point2d(rightScreen.X, rightScreen.Y);
            var screenRightPixLen = anchorPixel.DistanceTo(rightPixel);

            var bbox = m_hatch_bbox;
            // Hatch size on screen is the box diagonal (or the dial diameter when there is no
            // valid box) times pixels per unit, spread over 360 degrees.
            var maxDimW = bbox.IsValid ? bbox.Diagonal.Length : m_radius * 2;
            var hatchScreenPixW = screenRightPixLen * maxDimW;

            var pixelsPerDegree = hatchScreenPixW / 360.0;

            const double minGap = 3.5;
            double[] steps = {15, 5, 1, 0.5, 0.25, 0.1, 0.05, 0.025, 0.01};
            m_tick_step = 15;
            // Steps are tried from coarse to fine, and each one that leaves at least 3.5 pixels
            // between ticks overwrites the last, so the finest fitting step wins. At 2 pixels per
            // degree, 5 (10 px) is kept and 1 (2 px) is rejected. If no step fits, it stays 15.
            foreach (var step in steps)
            {
                if (pixelsPerDegree * step >= minGap) m_tick_step = step;
            }

            for (var deg = 0.0; deg < 360.0; deg += m_tick_step)
            {
                // Rounding to 9 decimals removes the drift from repeatedly adding fractional steps
                // before the multiple tests.
                var rounded = Math.Round(deg, 9);

                double[] stepsSorted = {15, 5, 1, 0.5, 0.25, 0.1, 0.05, 0.025, 0.01};
                double[] tickLens = {0.08, 0.048, 0.029, 0.017, 0.01, 0.006, 0.0036, 0.0022, 0.0013};
                var tickLen = tickLens[tickLens.Length - 1];
                var width = 1;
                // Finds the coarsest listed step that this angle is a multiple of, never going
                // finer than the current tick step; min(mod, step - mod) also accepts values just
                // below a multiple. With step 1, 30° matches 15 (length 0.08, width 2) and 7°
                // matches 1 (length 0.029, width 1).
                for (var i = 0; i < stepsSorted.Length; i++)
                {
                    if (stepsSorted[i] < m_tick_step - 1e-9) break;
                    var mod = rounded % stepsSorted[i];
                    mod = Math.Min(mod, stepsSorted[i] - mod);
                    if (mod < 1e-9)
                    {
                        tickLen = tickLens[i];
                        var is90 = Math.Abs(rounded % 90.0) < 1e-6;
                        var is45 = Math.Abs(rounded % 45.0) < 1e-6;
                        // Multiples of 90 and 45 get longer, thicker ticks; otherwise, multiples
                        // of 15 or 5 get width 2 and finer ones width 1.
                        if (is90) { tickLen *= 1.8; width = 3; break; }
                        if (is45) { tickLen *= 1.4; width = 2; break; }
                        width = i <= 1 ? 2 : 1;
                        break;
                    }
                }

                var radians = RhinoMath.ToRadians(deg);
                var dir = m_u0 * Math.Cos(radians) + m_plane.YAxis * Math.Sin(radians);
                // Tick lengths are fractions of the radius and run inward from the circle.
                var tickStart = m_anchor + dir * (m_radius - tickLen * m_radius);
                var tickEnd = m_anchor + dir * m_radius;
                args.Display.DrawLine(tickStart, tickEnd, circleColor, width);
            }

            var labelSteps = new[] { 90.0, 45.0, 15.0, 5.0 };
            var labelDeg = 90.0;
            // Label spacing is the finest of 90, 45, 15 and 5 degrees that leaves at least 30
            // pixels between labels, with 90 as the default.
            foreach (var candidate in labelSteps)
            {
                if (pixelsPerDegree * candidate >= 30.0) labelDeg = candidate;
            }

            var nA = Math.Min(255, cA + 60);
            var tickLabelColor = System.Drawing.Color.FromArgb(nA, crossColor.R, crossColor.G, crossColor.B);
            const int kLabelNudgePixels = 22;
            for (var deg = 0.0; deg < 360.0; deg += labelDeg)
            {
                var radians = RhinoMath.ToRadians(deg);
                var dir = (m_u0 * Math.Cos(radians)) + (m_plane.YAxis * Math.Sin(radians));
                var tickPoint = m_anchor + (dir * m_radius);
                var tickScreen = new Point3d(tickPoint);
                tickScreen.Transform(xform);
                // 5 pixels expressed in world units. The tick and a point just beyond it are
                // projected to get the outward screen direction, and the label is placed 22 pixels
                // along it. If that direction collapses on screen, the label is skipped.
                var labelOffset = 5.0 / Math.Max(screenRightPixLen, 1e-6);
                var labelTest = m_anchor + (dir * (m_radius + labelOffset));
                var labelScreen = new Point3d(labelTest);
                labelScreen.Transform(xform);
                var dx = labelScreen.X - tickScreen.X;
                var dy = labelScreen.Y - tickScreen.Y;
                var len = Math.Sqrt((dx * dx) + (dy * dy));
                if (len < 1e-6) continue;
                dx /= len;
                dy /= len;
                var textScreenPoint = new Point2d(
                    tickScreen.X + (dx * kLabelNudgePixels),
                    tickScreen.Y + (dy * kLabelNudgePixels));
                var textLabel = string.Format(System.Globalization.CultureInfo.InvariantCulture, "{0:0}°", deg);
                args.Display.Draw2dText(textLabel, tickLabelColor, textScreenPoint, true, 14);
            }

            var gripDir = GripLocation - m_anchor;
            if (!gripDir.Unitize())
            {
                gripDir = m_u0;
            }

            // A 30° arc centered on the grip, spanning ±15° about the normal, marks the grip on
            // the circle.
            var halfAngle = RhinoMath.ToRadians(15.0);
            var leftHalf = gripDir;
            leftHalf.Rotate(-halfAngle, m_axis_n);
            var rightHalf = gripDir;
            rightHalf.Rotate(halfAngle, m_axis_n);
            args.Display.DrawArc(new Arc(m_anchor + leftHalf * m_radius, GripLocation, m_anchor + rightHalf * m_radius), GripColor, 2);

            GripFillColor = (m_mouse_over || m_dragging) ? crossColor : GripColor;
            args.Display.DrawPoint(GripLocation, PointStyle.RoundSimple, GripRadius, GripColor);

            if (m_dragging)
            {
                args.Display.DrawLine(m_anchor, GripLocation, GripColor, 1);
                args.Display.DrawPoint(m_anchor, PointStyle.RoundControlPoint, 4, GripColor);

                // startRad is the current rotation, so the sweep arcs below end at the grip.
                var startRad = RhinoMath.ToRadians(m_get_rotation_deg());
                var sweep = m_drag_sweep_angle;
                // The sweep is reduced to within one turn; a full turn or more is drawn as exactly
                // ±2π.
                var sweepMod = sweep % (2.0 * Math.PI);
                if (Math.Abs(sweep) >= 2.0 * Math.PI)
                {
                    sweepMod = Math.Sign(sweep) * Math.PI * 2.0;
                }

                if (Math.Abs(sweepMod) > RhinoMath.ZeroTolerance)
                {
                    var dragStartDir = m_u0;
                    dragStartDir.Transform(Transform.Rotation(m_drag_start_angle, m_axis_n, Point3d.Origin));
                    if (dragStartDir.Unitize())
                    {
                        var startPoint = m_anchor + (dragStartDir * m_radius);
                        args.Display.DrawLine(m_anchor, startPoint, GripColor, 1);
                        var spokeCount = 5;
                        for (var s = 0; s < spokeCount; s++)
                        {
                            var scale = 1.0 - ((double)s / (double)spokeCount);
                            var radius = m_radius * scale;
                            // Each arc runs from the drag start direction, through the sweep
                            // midpoint, to the current direction. Passing through the midpoint
                            // makes the three-point arc follow the drag's direction: a start of 0°
                            // with a -90° sweep passes through -45° instead of going the long way
                            // round. The five arcs shrink from 1 to 0.2 of the radius, and arcs
                            // whose points coincide are invalid and skipped.
                            var arcMidRad = m_drag_start_angle + (sweepMod * 0.5);
                            var arcMidDir = m_u0;
                            arcMidDir.Transform(Transform.Rotation(arcMidRad, m_axis_n, Point3d.Origin));
                            var arcEndDir = m_u0;
                            arcEndDir.Transform(Transform.Rotation(startRad, m_axis_n, Point3d.Origin));
                            arcEndDir.Unitize();

                            var arcStartPoint = m_anchor + (dragStartDir * radius);
                            var arcMidPoint = m_anchor + (arcMidDir * radius);
                            var arcEndPoint = m_anchor + (arcEndDir * radius);

                            var arc = new Arc(arcStartPoint, arcMidPoint, arcEndPoint);
                            if (!arc.IsValid) continue;
                            var stepColor = System.Drawing.Color.FromArgb(60, GripColor.R, GripColor.G, GripColor.B);
                            args.Display.DrawArc(arc, stepColor, 1);
                        }
                    }
                }

                // Four translucent triangles, 90° apart with the first 20° past the current
                // rotation, sit on the circle with their apex along the tangent (normal × radial);
                // each is sized at 4.8% of the radius.
                var arrowLength = (m_radius * 0.048);
                var arrowCount = 4;
                var arrowFirstAngle = startRad + RhinoMath.ToRadians(20.0);
                for (var j = 0; j < arrowCount; j++)
                {
                    var angle = arrowFirstAngle + (2.0 * Math.PI * (double)j / (double)arrowCount);
                    var dir = m_u0;
                    dir.Transform(Transform.Rotation(angle, m_axis_n, Point3d.Origin));
                    dir.Unitize();
                    var sdir = Vector3d.CrossProduct(m_axis_n, dir);
                    sdir.Unitize();
                    var pTop = m_anchor + (dir * m_radius) + (sdir * arrowLength);
                    var pLeft = m_anchor + (dir * m_radius) - (sdir * arrowLength * 0.5) + (dir * arrowLength) * 0.5;
                    var pRight = m_anchor + (dir * m_radius) - (sdir * arrowLength * 0.5) - (dir * arrowLength) * 0.5;
                    var arrowColor = System.Drawing.Color.FromArgb(60, GripColor.R, GripColor.G, GripColor.B);
                    args.Display.DrawPolygon(new[] { pTop, pLeft, pRight }, arrowColor, true);
                }
            }

            if (m_mouse_over || m_dragging)
            {
                args.Display.DrawLine(m_anchor, GripLocation, GripColor, 1);
                args.Display.DrawPoint(m_anchor, PointStyle.RoundControlPoint, 4, GripColor);

                var inXform = args.Display.Viewport.GetTransform(CoordinateSystem.Screen, CoordinateSystem.World);
                var outXform = args.Display.Viewport.GetTransform(CoordinateSystem.World, CoordinateSystem.Screen);
                var labelLoc = new Point3d(GripLocation);
                labelLoc.Transform(outXform);
                // The rotation dot sits 24 pixels above the grip on screen.
                var label2Screen = new Point3d(labelLoc.X, labelLoc.Y - 24, labelLoc.Z);
                var coordScreen = new Point3d(label2Screen);
                coordScreen.Transform(inXform);
                // The number of decimal places follows the tick step: steps 15, 5 and 1 give one,
                // 0.5 to 0.1 give two, and 0.05 to 0.01 give three.
                var decimals = m_tick_step >= 1 ? 1 :
                               m_tick_step >= 0.1 ? 2 :
                               m_tick_step >= 0.01 ? 3 :
                               m_tick_step >= 0.001 ? 4 : 5;
                var coordText = string.Format(Localization.LocalizeString("Rotation: {0}", 3402), Math.Round(m_get_rotation_deg(), decimals).ToString("F" + decimals, System.Globalization.CultureInfo.InvariantCulture));
                args.Display.DrawDot(coordScreen, coordText, System.Drawing.Color.FromArgb(50, 50, 50), System.Drawing.Color.White);
            }

            base.OnDraw(args);
        }
    }
}
