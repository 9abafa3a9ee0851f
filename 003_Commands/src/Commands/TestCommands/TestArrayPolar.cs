/*
 * Copies the selected objects around an axis into a polar array, with a live preview and draggable
 * on-screen grips. RunCommand selects the objects, finds a center plane or axis, asks for the item
 * count and then loops on an option prompt. The grips, the floating value popups and the
 * command-line options all edit the same instance fields (count, fill angle, step angle, Z offset,
 * rotate). Each edit copies those fields into the preview conduit, repositions the grips and times
 * out the pending prompt so the loop rebuilds it with the new values. On Enter the command bakes
 * one copy per index from 1 to Items-1 with the same transform the preview draws. The grips read
 * state through delegates and report changes through callbacks, so they never hold their own copy
 * of the array settings.
 */
using Rhino;
using Rhino.Collections;
using Rhino.Commands;
using Rhino.DocObjects;
using Rhino.Display;
using Rhino.Geometry;
using Rhino.Input;
using Rhino.Input.Custom;
using Rhino.UI;
using System;
using System.Drawing;
using System.Globalization;

namespace Commands.Commands.TestCommands
{
    /// <summary>
    /// The command runs with the hidden command style and is registered under the English name
    /// below.
    /// </summary>
    [CommandStyle(Style.Hidden)]
    public class TestArrayPolar : TransformCommand
    {
        public TestArrayPolar() { }
        public override string EnglishName => "TestArrayPolar";

        /// <summary>
        /// Not reset in RunCommand, so the item count from one run becomes the default of the next.
        /// </summary>
        int m_copies = 3;                //    Items
        /// <summary>
        /// Reset to a full turn at the start of every run, unlike the item count.
        /// </summary>
        double m_degrees = 360.0;        //    FillAngle (sweep/fill angle) in degrees
        /// <summary>
        /// Distance each copy rises along the axis per index, so copy i is lifted by ZOffset × i.
        /// Like the item count, it carries over between runs.
        /// </summary>
        double m_zoffset;

        /// <summary>
        /// Step for the current fill angle and item count, read by the conduit, the prompts and the
        /// step grip.
        /// </summary>
        private double StepDegrees()
        {
            return StepDegrees(m_degrees, m_copies);
        }

        // explicit per-copy angle (StepAngle) when entered, unset otherwise
        double m_step_angle = RhinoMath.UnsetValue;

        /// <summary>
        /// True turns each copy with the rotation. False only moves the selection's bounding-box
        /// center to the rotated position, so copies keep their orientation.
        /// </summary>
        bool m_rotate = true;
        /// <summary>
        /// Plane saved after a successful bake. While it is valid, the center prompt offers
        /// UseLastAxis to reuse it, including any center move made in that run.
        /// </summary>
        Plane m_last_axis = Plane.Unset;

        /// <summary>
        /// Worked cases: (360, 3) gives 120; (180, 3) gives 90, so the copies sit at 0, 90 and 180;
        /// (-360, 4) gives -90. A count below 2 is treated as 2, so (90, 1) gives 90.
        /// </summary>
        static double StepDegrees(double fillDegrees, int copies)
        {
            // a full 360° sweep divides by the copy count so the first and last
            // copies do not overlap; a partial sweep divides by copies-1 so the
            // last copy lands on the far edge of the fill-angle wedge.
            if (copies < 2)
                copies = 2;
            // Only an exact magnitude of 360 counts as a full turn. Any other value, such as
            // 359.9, takes the copies-1 branch.
            if (Math.Abs(fillDegrees) == 360.0)
                return fillDegrees / copies;
            return fillDegrees / (copies - 1.0);
        }

        /// <summary>
        /// Preview of the array. The command writes the public fields before each redraw and also
        /// uses CalculateTransform to bake, so the preview and the result cannot disagree.
        /// </summary>
        sealed class PolarArrayConduit : DisplayConduit
        {
            public RhinoObject[] Objects = Array.Empty<RhinoObject>();
            public BoundingBox Bbox = BoundingBox.Unset;
            public int Copies;
            public double Degrees;
            public double ZOffset;
            public Vector3d Normal;
            public Point3d Center;
            public bool Rotate = true;
            public bool UseHighlightColor;

            /// <summary>
            /// Transform for copy index i. The rotation angle is Degrees × i, converted to radians,
            /// about Normal through Center. For example Degrees 120 and i 2 give 240°. With ZOffset
            /// set, the rise Normal × ZOffset × i is multiplied on the left, so it applies after
            /// the rotation or translation.
            /// </summary>
            public Transform CalculateTransform(int i)
            {
                var rot = Transform.Rotation(Degrees * i * Math.PI / 180.0, Normal, Center);
                Transform xf;
                if (Rotate)
                {
                    xf = rot;
                }
                else
                {
                    // Without rotation, the bounding box of the whole selection is the reference,
                    // so all objects shift by one shared vector and stay together.
                    var center = Bbox.Center;
                    center.Transform(rot);
                    xf = Transform.Translation(center - Bbox.Center);
                }
                // With a zero offset the extra translation is left out, so the transform is the
                // plain rotation or translation.
                return ZOffset != 0.0
                    ? Transform.Translation(Normal * (ZOffset * i)) * xf
                    : xf;
            }

            /// <summary>
            /// Widens the view's bounding box by the box of each copy so the preview is not
            /// clipped. It starts at index 1 because index 0 is the originals, which the document
            /// already covers. An invalid box adds nothing.
            /// </summary>
            protected override void CalculateBoundingBox(CalculateBoundingBoxEventArgs e)
            {
                if (!Bbox.IsValid)
                    return;
                for (int i = 1; i < Copies; i++)
                {
                    var xf = CalculateTransform(i);
                    var bbox = Bbox;
                    bbox.Transform(xf);
                    e.IncludeBoundingBox(bbox);
                }
            }

            /// <summary>
            /// Draws the tracked center point, then every selected object under each copy
            /// transform. Null entries in the object array are skipped.
            /// </summary>
            protected override void DrawOverlay(DrawEventArgs e)
            {
                e.Display.DrawPoint(Center, ApplicationSettings.AppearanceSettings.TrackingColor);
                if (Objects is null)
                    return;
                for (int i = 1; i < Copies; i++)
                {
                    var xf = CalculateTransform(i);
                    foreach (var obj in Objects)
                    {
                        if (obj == null)
                            continue;
                        e.Display.DrawObject(obj, xf);
                    }
                }
            }
        }

        /// <summary>
        /// Small borderless floating window holding one numeric field. It is centered on a grip's
        /// screen position and passes the typed value to a callback when Enter is pressed or focus
        /// leaves. Escape closes it without calling the callback.
        /// </summary>
        sealed class GripValuePopup : Eto.Forms.FloatingForm
        {
            readonly RhinoViewport m_viewport;
            readonly Point3d m_point;
            readonly Rhino.UI.Controls.NumericUpDownWithUnitParsing m_input;
            readonly Action<double> m_commit;

            /// <summary>
            /// min and max bound the field, decimals sets its displayed precision and increment its
            /// step. commit receives the final value and may be null.
            /// </summary>
            public GripValuePopup(Eto.Forms.Window owner, RhinoViewport viewport, Point3d point,
                                  double value, double min, double max, int decimals, double increment, Action<double> commit)
            {
                m_viewport = viewport;
                m_point = point;
                m_commit = commit;
                Owner = owner;
                Resizable = false;
                Maximizable = false;
                Minimizable = false;
                ShowInTaskbar = false;
                Padding = Eto.Drawing.Padding.Empty;
                WindowStyle = Eto.Forms.WindowStyle.None;

                // WantReturn lets Enter reach the KeyDown handler below, where it commits the
                // value.
                m_input = new Rhino.UI.Controls.NumericUpDownWithUnitParsing(true) { WantReturn = true, Width = 90 };
                m_input.MinValue = min;
                m_input.MaxValue = max;
                m_input.DecimalPlaces = decimals;
                m_input.Increment = increment;
                m_input.Value = value;
                m_input.KeyDown += OnInputKeyDown;
                m_input.LostFocus += OnInputLostFocus;

                var layout = new Eto.Forms.TableLayout { Padding = new Eto.Drawing.Padding(2) };
                layout.Rows.Add(new Eto.Forms.TableRow(m_input));
                Content = layout;
                // On Windows the form is sized to its content's preferred size; on other platforms
                // the size is left as set.
                if (Rhino.Runtime.HostUtils.RunningOnWindows)
                    Size = (Eto.Drawing.Size)Content.GetPreferredSize();
            }

            /// <summary>
            /// Positioning waits for load so the form's Size is known when it is centered. The
            /// owner move and resize handlers added here are removed in OnUnLoad. Focus goes to the
            /// field so typing starts at once.
            /// </summary>
            protected override void OnLoadComplete(EventArgs e)
            {
                base.OnLoadComplete(e);
                SetLocation();
                Owner.LocationChanged += Owner_Moved;
                Owner.SizeChanged += Owner_Moved;
                m_input.Focus();
            }

            protected override void OnUnLoad(EventArgs e)
            {
                base.OnUnLoad(e);
                Owner.LocationChanged -= Owner_Moved;
                Owner.SizeChanged -= Owner_Moved;
            }

            void Owner_Moved(object sender, EventArgs e)
            {
                SetLocation();
            }

            void Commit()
            {
                // The callback is optional; without one the value is dropped.
                m_commit?.Invoke(m_input.Value);
            }

            /// <summary>
            /// Enter commits first and then queues the close. The close runs later on the UI thread
            /// instead of inside the form's own key handler.
            /// </summary>
            void OnInputKeyDown(object sender, Eto.Forms.KeyEventArgs e)
            {
                if (e.Key == Eto.Forms.Keys.Enter)
                {
                    Commit();
                    Eto.Forms.Application.Instance.AsyncInvoke(CloseSafe);
                }
                else if (e.Key == Eto.Forms.Keys.Escape)
                {
                    Eto.Forms.Application.Instance.AsyncInvoke(CloseSafe);
                }
            }

            /// <summary>
            /// The check is deferred so focus has settled. It commits and closes only if the field
            /// still lacks focus at that point, which treats clicking elsewhere as accepting the
            /// value.
            /// </summary>
            void OnInputLostFocus(object sender, EventArgs e)
            {
                Eto.Forms.Application.Instance.AsyncInvoke(() =>
                {
                    if (!m_input.HasFocus)
                    {
                        Commit();
                        CloseSafe();
                    }
                });
            }

            /// <summary>
            /// Enter, Escape and focus loss can each queue a close. The disposed and loaded check
            /// makes any close after the first do nothing.
            /// </summary>
            void CloseSafe()
            {
                if (!IsDisposed && Loaded)
                    Close();
            }

            /// <summary>
            /// Maps the world point to viewport client coordinates, then to screen coordinates,
            /// then to Eto's screen space. On macOS it divides by the logical pixel size. Half the
            /// form's size is subtracted so the form is centered on the point. An invalid point
            /// leaves the location unchanged.
            /// </summary>
            void SetLocation()
            {
                if (!m_point.IsValid)
                    return;
                var screen = m_viewport.ClientToScreen(m_viewport.WorldToClient(m_point));
                var location = screen.ToEtoScreen(Screen);
                if (Rhino.Runtime.HostUtils.RunningOnOSX)
                    location /= Screen.LogicalPixelSize;
                Location = (Eto.Drawing.Point)(location - (Eto.Drawing.SizeF)(Size / 2));
            }
        }

        // floating value popup for a grip, anchored at the grip's screen location
        void ShowGripPopup(MouseState mouse, Point3d worldLoc, double value, double min, double max,
                                      int decimals, double increment, Action<double> commit)
        {
            // Without a mouse state or a view there is no viewport to anchor to, so no popup
            // opens.
            if (mouse?.View is null)
                return;
            // The popup is owned by the document's main window, and its position follows that
            // window through the handlers added on load.
            var owner = Rhino.UI.RhinoEtoApp.MainWindowForDocument(mouse.View.Document);
            var popup = new GripValuePopup(owner, mouse.View.ActiveViewport, worldLoc,
                                           value, min, max, decimals, increment, commit);
            // Show is modeless: the command's prompt loop keeps running, and the commit callback
            // fires later from the UI.
            popup.Show();
        }

        /// <summary>
        /// The sequence is: select objects; set the center plane from a picked point, the CPlane, a
        /// drawn axis or the last axis; ask for the item count; run the grip and option loop; bake.
        /// The outer try/finally disables the preview on every return after it is enabled.
        /// </summary>
        protected override Result RunCommand(RhinoDoc doc, RunMode mode)
        {
            // Step and fill angles start fresh each run. Items, ZOffset and Rotate keep their
            // previous values.
            m_step_angle = RhinoMath.UnsetValue;
            m_degrees = 360.0;
            using var objects = new TransformObjectList();
            // TransformCommand's selection prompt. Any result other than Success, such as a
            // cancel, ends the command with that result.
            var rc = SelectObjects("Select objects to array", objects);
            if (rc != Result.Success)
                return rc;

            // WorldXY remains only if none of the branches below replaces it.
            var plane = Plane.WorldXY;
            using var gp = new GetPoint();
            gp.SetCommandPrompt("Center of polar array. Press Enter to use the CPlane origin");
            int opt_axis = gp.AddOption("Axis");
            // The last-axis option exists only after a successful run. Otherwise -1 can never
            // equal an option index.
            int opt_last_axis = m_last_axis.IsValid ? gp.AddOption("UseLastAxis") : -1;
            // The picked point is constrained to the construction plane.
            gp.ConstrainToConstructionPlane(false);
            gp.AcceptNothing(true);
            var gr = gp.Get();
            // A picked point keeps the orientation of that view's CPlane and moves the origin to
            // the point, so the axis is the CPlane normal through the pick.
            if (gr == GetResult.Point)
            {
                var view = gp.View() ?? doc.Views.ActiveView;
                if (view is null)
                    return Result.Failure;
                plane = view.ActiveViewport.ConstructionPlane();
                plane.Origin = gp.Point();
            }
            else if (gr == GetResult.Nothing)
            {
                // Enter uses the CPlane unchanged, with its origin as the center.
                var view = gp.View() ?? doc.Views.ActiveView;
                if (view is null)
                    return Result.Failure;
                plane = view.ActiveViewport.ConstructionPlane();
            }
            else if (gr == GetResult.Option)
            {
                int idx = gp.OptionIndex();

                if (idx == opt_axis)
                {
                    // A drawn line sets the axis: its start point is the center and its direction
                    // is the normal.
                    using var gl = new GetLine();
                    gl.FirstPointPrompt = "Start of polar axis";
                    gl.SecondPointPrompt = "End of polar axis (Press Enter to use CPlane z-axis direction)";
                    gl.GetLineMode = GetLineMode.CPlaneNormalVector;

                    var result = gl.Get(out var line);
                    if (result != Result.Success)
                        return result;
                    var dir = line.To - line.From;
                    // A zero-length line has no direction, so the command fails.
                    if (!dir.Unitize())
                        return Result.Failure;
                    // The plane's X and Y axes are chosen by the constructor around the normal.
                    // The ring grips do not use them directly; they build their own X axis toward
                    // the geometry.
                    plane = new Plane(line.From, dir);
                }
                else if (idx == opt_last_axis)
                {
                    plane = m_last_axis;
                }
            }
            else
            {
                // Cancel, or any other result from the center prompt, ends the command.
                return Result.Cancel;
            }

            var bbox = objects.GetBoundingBox(true, false);
            bool old_rotate = !m_rotate;

            // live preview of the copies, enabled for the whole run
            var conduit = new PolarArrayConduit
            {
                Normal = plane.Normal,
                Center = plane.Origin,
                Objects = objects.ObjectArray(),
                Bbox = bbox
            };
            // The preview turns on before the item count prompt, so the copies show while the
            // count is being entered.
            conduit.Enabled = true;
            doc.Views.Redraw();
            try
            {
                // The count has a lower limit of 2. Enter keeps the stored count, and any result
                // other than a number or Enter cancels.
                using var gr_count = new GetInteger();        //    Items
                gr_count.SetCommandPrompt("Number of items");
                gr_count.SetDefaultInteger(m_copies);
                gr_count.SetLowerLimit(2, false);
                gr_count.AcceptNothing(true);
                var cr = gr_count.Get();
                if (cr == GetResult.Number)
                    m_copies = gr_count.Number();
                else if (cr != GetResult.Nothing)
                    return Result.Cancel;

                conduit.UseHighlightColor = true;

                var cross = ApplicationSettings.AppearanceSettings.CrosshairColor; // grips are reference geometry
                // Grip radii scale the protractor radius so the rings nest: count at 0.5, fill
                // angle at 0.7, step angle at 0.9, Z offset at 1.0. For a radius of 10 they sit at
                // 5, 7, 9 and 10. The lambdas are evaluated on each grip update, so they follow
                // center moves.
                Func<double> getOffsetRadius = () => ProtractorRadius(plane, bbox);             //    grip radius funcs
                Func<double> getCountRadius = () => ProtractorRadius(plane, bbox) * 0.5;
                Func<double> getAngleRadius = () => ProtractorRadius(plane, bbox) * 0.7;
                Func<double> getStepRadius = () => ProtractorRadius(plane, bbox) * 0.9;
                // The Z offset grip's lift above the ring is fixed at zero.
                Func<double> getLift = () => 0.0;

                // The ring plane's X axis points from the center toward the geometry, so 0° sits
                // at the originals. Y is normal × X, so positive grip angles turn the same way as
                // the conduit's rotation about the normal.
                Func<Plane> getRingPlane = () => // local plane, x toward geometry centroid
                {
                    var x = GeometryDirection(plane, bbox);
                    return new Plane(plane.Origin, x, Vector3d.CrossProduct(plane.Normal, x));
                };

                // Declared before they are built because updateRing captures them. The
                // null-conditional calls keep updateRing working before all four exist.
                PolarAngleGrip angleGrip = null;
                PolarCountGrip countGrip = null;
                PolarZOffsetGrip zoffsetGrip = null;
                PolarCenterGrip centerGrip = null;
                // Set by a double-click on the center grip and consumed in the loop's Timeout
                // branch, where the point pick can run.
                bool centerEditRequested = false;

                // Copies every array setting into the conduit. It must run before a redraw, or the
                // preview shows stale values.
                Action updateConduit = () =>
                {
                    conduit.Copies = m_copies;
                    conduit.Degrees = StepDegrees();
                    conduit.Rotate = m_rotate;
                    conduit.ZOffset = m_zoffset;
                    conduit.Bbox = bbox;
                    conduit.Center = plane.Origin;
                    conduit.Normal = plane.Normal;
                };
                Action updateRing = () =>
                {
                    angleGrip?.UpdateGripLocation();
                    countGrip?.UpdateGripLocation();
                    zoffsetGrip?.UpdateGripLocation();
                    centerGrip?.UpdateGripLocation();
                };
                // Shared by every grip and popup callback. TimeoutActiveGet makes the pending
                // GetOption return Timeout, so the loop rebuilds its prompt and option values from
                // the new state.
                Action refreshFeedback = () =>                    // per-change refresh: conduit + grips + viewport
                {
                    updateConduit();
                    updateRing();
                    doc.Views.Redraw();
                    doc.TimeoutActiveGet();
                };

                // angle grip owns FillAngle (Items survives),
                // count grip owns Items (FillAngle survives; StepAngle re-derives).
                Action<double> onAngleGrip = deg =>
                {
                    m_step_angle = RhinoMath.UnsetValue;
                    m_degrees = deg;
                    refreshFeedback();
                };

                Action<int> onCountGrip = count =>
                {
                    // A count change also clears the step angle. The step then follows again from
                    // the stored fill angle and the new count.
                    m_step_angle = RhinoMath.UnsetValue;
                    m_copies = count;
                    refreshFeedback();
                };
                Action<double> onZOffsetGrip = z =>
                {
                    m_zoffset = z;
                    refreshFeedback();
                };
                Action<Point3d> onCenterGrip = pt =>
                {
                    // plane is captured by reference in these lambdas, so moving its origin moves
                    // the conduit center, the ring plane and every grip.
                    plane.Origin = pt;
                    refreshFeedback();
                };

                // A grip cannot start a point pick while GetOption is waiting. The double-click
                // sets a flag and times out the get instead, and the loop handles the pick.
                Action raiseCenterGrip = () => // double-click on the center grip asks for a picked point
                {
                    centerEditRequested = true;
                    doc.TimeoutActiveGet();
                };

                // Fill-angle grip on the 0.7 ring, colored by the world axis nearest the plane
                // normal, with seam snapping on. Its popup accepts 0 to 360 with 2 decimals.
                angleGrip = new PolarAngleGrip(() => m_degrees, getRingPlane, getAngleRadius, onAngleGrip,
                    (mouse, loc) => ShowGripPopup(mouse, loc, m_degrees, 0.0, 360.0, 2,
                        1.0, angle =>
                        {
                            m_step_angle = RhinoMath.UnsetValue;
                            // Popup values are clamped to 0 to 360. The popup's own limits bound
                            // the field as well.
                            m_degrees = Clamp(angle, 0.0, 360.0);
                            refreshFeedback();
                        }), AxisColor(plane.Normal), cross, "FillAngle: {0}", true);
                // Count grip on the 0.5 ring, drawn in gold. Its popup allows 2 to 1000 whole
                // items.
                countGrip = new PolarCountGrip(() => m_copies, () => m_degrees, getRingPlane, getCountRadius, onCountGrip,
                    (mouse, loc) => ShowGripPopup(mouse, loc, m_copies, 2.0, 1000.0,
                        0, 1.0, count =>
                        {
                            m_step_angle = RhinoMath.UnsetValue;
                            // The popup returns a double, so it is rounded and held at 2 or more.
                            // For example 3.6 becomes 4.
                            m_copies = Math.Max(2, (int)Math.Round(count));
                            refreshFeedback();
                        }), Color.Gold);
                // Z offset grip along the axis. Its popup allows ±1e9 with 3 decimals.
                zoffsetGrip = new PolarZOffsetGrip(() => m_zoffset, () => m_copies, getRingPlane,
                    getOffsetRadius, () => m_degrees, getLift, onZOffsetGrip,
                    (mouse, loc) => ShowGripPopup(mouse, loc, m_zoffset,
                        -1e9, 1e9, 3, // limits
                        1.0, value =>
                        {
                            m_zoffset = value;
                            refreshFeedback();
                        }),
                    ApplicationSettings.AppearanceSettings.GetWidgetColor(ApplicationSettings.WidgetColor.WAxisColor));

                // Plane is a struct, so this copy keeps the original plane. Center drags and
                // center picks stay in it even after plane.Origin moves.
                var centerOriginPlane = plane;
                centerGrip = new PolarCenterGrip(centerOriginPlane, () => plane.Origin,
                    onCenterGrip, raiseCenterGrip, cross);
                // One group id for the four ring grips, so RemoveByGroupId removes them all in one
                // call.
                var ringGroupId = Guid.NewGuid();
                Action addGrips = () => // add the grips to the display
                {
                    doc.ViewUserInterface.Add(angleGrip, ringGroupId);
                    doc.ViewUserInterface.Add(countGrip, ringGroupId);
                    doc.ViewUserInterface.Add(zoffsetGrip, ringGroupId);
                    doc.ViewUserInterface.Add(centerGrip, ringGroupId);
                };
                addGrips();

                // The inner finally removes the ring grips on every exit from the loop, including
                // cancel and failure returns.
                try
                {
                    using var gr_opt = new GetOption();
                    gr_opt.AcceptNothing(true);
                    for (; ; )
                    {
                        // Options are cleared and re-added each pass because the option objects
                        // are created with the current values.
                        gr_opt.ClearCommandOptions();
                        conduit.Copies = m_copies;
                        conduit.Degrees = StepDegrees();
                        conduit.Rotate = m_rotate;
                        conduit.ZOffset = m_zoffset;
                        conduit.Bbox = bbox;
                        conduit.Center = plane.Origin;
                        conduit.Normal = plane.Normal;
                        updateRing();
                        doc.Views.Redraw();

                        // The prompt shows StepAngle when one was set explicitly, otherwise
                        // FillAngle. The format drops trailing zeros, so 45 shows as "45" and
                        // 33.333 as "33.33".
                        string gr_opt_line = Rhino.RhinoMath.IsValidDouble(m_step_angle)
                            ? string.Format(CultureInfo.InvariantCulture,
                                "Drag grips or press Enter to accept. StepAngle = {0:0.##}",
                                m_step_angle)
                            : string.Format(CultureInfo.InvariantCulture,
                                "Drag grips or press Enter to accept. FillAngle = {0:0.##}",
                                m_degrees);
                        gr_opt.SetCommandPrompt(gr_opt_line);

                        // The Items option keeps a lower limit of 2, matching the count prompt and
                        // the grips.
                        var opt_items = new OptionInteger(m_copies, true, 2);
                        int opt_items_idx = gr_opt.AddOptionInteger("Items", ref opt_items);
                        int opt_fill_angle = gr_opt.AddOption("FillAngle");
                        int opt_step_angle = gr_opt.AddOption("StepAngle");
                        var opt_rotate = new OptionToggle(m_rotate, "No", "Yes");
                        int opt_rotate_idx = gr_opt.AddOptionToggle("Rotate", ref opt_rotate);
                        // ZOffset is shown rounded to the document's distance display precision.
                        var opt_zoffset = new OptionDouble(Math.Round(m_zoffset, doc.ModelDistanceDisplayPrecision));
                        int opt_zoffset_idx = gr_opt.AddOptionDouble("ZOffset", ref opt_zoffset);
                        var gr_opt_get = gr_opt.Get();

                        // Enter accepts the current settings and falls through to the bake.
                        if (gr_opt_get == GetResult.Nothing)
                        {
                            break;
                        }
                        else if (gr_opt_get == GetResult.Timeout)
                        {
                            if (centerEditRequested)
                            {
                                centerEditRequested = false;
                                // The grips are removed during the pick so clicks land on the
                                // point prompt, not on a grip.
                                doc.ViewUserInterface.RemoveByGroupId(ringGroupId);
                                doc.Views.Redraw();

                                // grips are removed while a new center is picked
                                var gp_center = new GetPoint();
                                gp_center.SetCommandPrompt("New center of polar array");
                                // The pick is constrained to the original plane and shows a rubber
                                // band from the current center. Taking the closest point keeps the
                                // center in that plane. Any result other than a point leaves the
                                // center unchanged, and the grips are added back either way.
                                gp_center.Constrain(centerOriginPlane, false);
                                gp_center.SetBasePoint(plane.Origin, true);
                                if (gp_center.Get() == GetResult.Point)
                                {
                                    plane.Origin = centerOriginPlane.ClosestPoint(gp_center.Point());
                                    updateConduit();
                                }
                                addGrips();
                                doc.Views.Redraw();
                            }
                        }
                        else if (gr_opt_get != GetResult.Option)
                        {
                            // Escape or any other unexpected result cancels the whole command. The
                            // finally blocks still remove the grips and the preview.
                            return Result.Cancel;
                        }
                        else
                        {
                            int idx = gr_opt.OptionIndex();
                            if (idx == opt_items_idx)
                            {
                                m_copies = opt_items.CurrentValue;
                            }
                            else if (idx == opt_zoffset_idx)
                            {
                                m_zoffset = opt_zoffset.CurrentValue;
                            }
                            else if (idx == opt_rotate_idx)
                            {
                                m_rotate = opt_rotate.CurrentValue;
                                if (!old_rotate)
                                    bbox = objects.GetBoundingBox(true, false);
                            }
                            else if (idx == opt_fill_angle)
                            {
                                // The FillAngle sub-prompt updates m_degrees itself. On success
                                // the loop continues; a cancel or failure there ends the command
                                // with that result.
                                var result = GetAngleToFill(plane);
                                if (result == Result.Success)
                                {
                                    continue;
                                }
                                else
                                {
                                    return result;
                                }
                            }
                            else if (idx == opt_step_angle)
                            {
                                // the ring grips are retired for the duration of the
                                // step sub-prompt and re-added at its end.
                                doc.ViewUserInterface.RemoveByGroupId(ringGroupId);
                                // Temporary grip on the 0.9 ring that shows the current step. A
                                // new step sets fill = step × (Items - 1); for example step 30
                                // with 5 items gives fill 120, and StepDegrees(120, 5) gives back
                                // 30. Seam snapping is off for this grip.
                                var stepGrip = new PolarAngleGrip(
                                    () => StepDegrees(), getRingPlane, getStepRadius,
                                    deg =>
                                    {
                                        m_step_angle = deg;
                                        // The factor is held at 1 or more, so the fill is never
                                        // zero or negative from a small count.
                                        m_degrees = deg * Math.Max(1, m_copies - 1);
                                        refreshFeedback();
                                    },
                                    (mouse, loc) => ShowGripPopup(mouse, loc, StepDegrees(), 0.0, 360.0,
                                        2, 1.0, v =>
                                        {
                                            m_step_angle = v;
                                            m_degrees = v * Math.Max(1, m_copies - 1);
                                            refreshFeedback();
                                        }),
                                    Color.OrangeRed, Color.OrangeRed, "StepAngle: {0}", false);
                                var stepGroupId = Guid.NewGuid();
                                // The step grip gets its own group so it can be removed without
                                // touching the ring grips.
                                doc.ViewUserInterface.Add(stepGrip, stepGroupId);
                                try
                                {
                                    // The step prompt repeats while grip or popup edits time it
                                    // out. Enter, Escape or any other result only ends step mode
                                    // and returns to the main loop; it does not cancel the
                                    // command.
                                    var gp_step = new GetOption();
                                    gp_step.AcceptNothing(true);
                                    do
                                    {
                                        gp_step.ClearCommandOptions();
                                        conduit.Copies = m_copies;
                                        conduit.Degrees = StepDegrees();
                                        conduit.Rotate = m_rotate;
                                        conduit.ZOffset = m_zoffset;
                                        conduit.Bbox = bbox;
                                        conduit.Center = plane.Origin;
                                        conduit.Normal = plane.Normal;
                                        stepGrip.UpdateGripLocation();
                                        doc.Views.Redraw();
                                        gp_step.SetCommandPrompt(string.Format(CultureInfo.InvariantCulture,
                                            "Drag the step-angle handle (double-click to type). Press Enter when done. StepAngle = {0:0.##}",
                                            StepDegrees()));
                                    } while (gp_step.Get() == GetResult.Timeout);
                                }
                                finally
                                {
                                    // Runs however step mode ends: the step grip goes and the ring
                                    // grips come back.
                                    doc.ViewUserInterface.RemoveByGroupId(stepGroupId);
                                    addGrips();
                                    doc.Views.Redraw();
                                }
                            }
                        }
                    }
                }
                finally
                {
                    // Ring grips are removed before the bake, so no grip is in the views while
                    // copies are added.
                    doc.ViewUserInterface.RemoveByGroupId(ringGroupId);
                }

                // final conduit values → bake transforms.
                conduit.Copies = m_copies;
                // The conduit is synced once more so the bake uses the same values as the last
                // preview.
                conduit.Degrees = StepDegrees();
                conduit.Rotate = m_rotate;
                conduit.ZOffset = m_zoffset;
                conduit.Bbox = bbox;
                conduit.Center = plane.Origin;
                conduit.Normal = plane.Normal;

                // bake one copy per previewed index 1..Copies-1, using the same
                // transform the preview draws.
                for (int i = 1; i < m_copies; i++)
                {
                    // Index 0 is the originals, so one transformed copy is added for each index
                    // from 1 to Items-1. For 4 items at a 90° step, copies land at 90°, 180° and
                    // 270°.
                    var xf = conduit.CalculateTransform(i);
                    TransformObjects(objects, xf, true, true);
                }
                // Saved only when the bake is reached, so a cancelled run leaves the previous axis
                // in place.
                m_last_axis = plane;
                return Result.Success;
            }
            finally
            {
                // unconditional — every exit path (success, Cancel, error).
                conduit.Enabled = false;
                doc.Views.Redraw();
            }
        }

        /// <summary>
        /// Radius for the grip rings: the distance of the box center from the axis, measured in the
        /// plane. It is at least half the box diagonal and at least 1. Center 8 from the axis with
        /// diagonal 6 gives 8; center on the axis with diagonal 4 gives 2; a tiny box near the axis
        /// gives 1.
        /// </summary>
        static double ProtractorRadius(Plane plane, BoundingBox bbox)
        {
            double r = 0.0;
            if (bbox.IsValid)
            {
                var v = (bbox.Center - plane.Origin);
                // Removes the component along the normal, leaving only the in-plane distance.
                v -= (v * plane.Normal) * plane.Normal;  // project to plane
                r = v.Length;
                double d = 0.5 * bbox.Diagonal.Length;
                if (r < d)
                    r = d;
            }
            if (r < 1.0)
                r = 1.0;
            return r;
        }

        // the "reference direction" — the direction the fill angle is measured
        // from. Chosen as the arm pointing at the bounding-box centroid,
        // projected onto the plane; falls back to the plane's X axis when the
        // centroid is on (or near) the center.
        static Vector3d GeometryDirection(Plane plane, BoundingBox bbox)
        {
            // An invalid box starts from a zero vector, which then falls back to the plane's X
            // axis below.
            var v = bbox.IsValid
                ? bbox.Center - plane.Origin
                : Vector3d.Zero;
            v -= (v * plane.Normal) * plane.Normal;
            // Unitize fails for a zero or near-zero vector. This covers a box centered on the
            // axis.
            if (!v.Unitize())
                v = plane.XAxis;
            return v;
        }

        // widget color of the world axis closest to the given direction
        static Color AxisColor(Vector3d axis)
        {
            // Ties go to X, then Y, so an axis at 45° between X and Y gets the U color. A normal
            // of (0, 0, 1) gets the W color.
            var a = Math.Abs(axis * Vector3d.XAxis);
            var b = Math.Abs(axis * Vector3d.YAxis);
            var c = Math.Abs(axis * Vector3d.ZAxis);
            if (a >= b && a >= c)
                return ApplicationSettings.AppearanceSettings.GetWidgetColor(ApplicationSettings.WidgetColor.UAxisColor);
            if (b >= a && b >= c)
                return ApplicationSettings.AppearanceSettings.GetWidgetColor(ApplicationSettings.WidgetColor.VAxisColor);
            return ApplicationSettings.AppearanceSettings.GetWidgetColor(ApplicationSettings.WidgetColor.WAxisColor);
        }

        static double Clamp(double v, double lo, double hi)
        {
            // Inclusive bounds; a value equal to either limit comes back unchanged.
            return v < lo ? lo : (v > hi ? hi : v);
        }

        // Angle to fill:
        // prompt 1 — angle or first reference point, default the current fill angle;
        // prompt 2 — second reference point (only reached when a point was
        // given): the sweep from the first to the second point becomes the fill angle.
        // Nothing keeps the current fill angle.
        Result GetAngleToFill(Plane anglePlane)
        {
            // The step angle is cleared even if the current fill angle is kept, so the main prompt
            // then shows FillAngle.
            m_step_angle = RhinoMath.UnsetValue;
            var plane = anglePlane;
            // The first getter is constrained to the plane, draws a line from the center and a
            // tracking circle through the cursor.
            var gp1 = new AngleFirstPointGetter(plane);
            gp1.SetCommandPrompt("Angle to fill or first reference point");
            gp1.SetDefaultNumber(m_degrees);
            gp1.AcceptNumber(true, false);
            gp1.AcceptNothing(true);
            var gr1 = gp1.Get();
            if (gr1 == GetResult.Number)
            {
                // A typed angle is taken as entered; no range limit is applied on this path.
                m_degrees = gp1.Number();
                return Result.Success;
            }
            if (gr1 == GetResult.Nothing)
                return Result.Success;
            if (gr1 != GetResult.Point)
                return Result.Cancel;

            // rotate the anglePlane about its z-axis to p1
            var pt1 = plane.ClosestPoint(gp1.Point());
            var v0 = pt1 - plane.Origin;
            // A reference point at the center gives no direction. The Failure result ends the
            // command through the FillAngle branch.
            if (!v0.Unitize())
                return Result.Failure;
            // The plane is rebuilt with X toward the first reference point, so the sweep is
            // measured from that point around the original normal.
            var tmp = Vector3d.CrossProduct(plane.ZAxis, v0);
            tmp.Unitize();
            plane = new Plane(plane.Origin, v0, tmp);

            // The second getter tracks a signed arc from the reference point to the cursor.
            var gp2 = new AngleSweepPointGetter(plane, pt1);
            gp2.SetCommandPrompt("Second reference point");
            gp2.SetDefaultNumber(m_degrees);
            gp2.AcceptNumber(true, false);
            gp2.AcceptNothing(true);
            var gr2 = gp2.Get();
            if (gr2 == GetResult.Point)
            {
                // The arc is recomputed at the accepted point. Angle() is in radians and negative
                // for a clockwise sweep, so the fill angle can come out negative.
                gp2.CalculateArc(gp2.Point());
                m_degrees = RhinoMath.ToDegrees(gp2.Angle());
                return Result.Success;
            }
            if (gr2 == GetResult.Number)
            {
                m_degrees = gp2.Number();
                return Result.Success;
            }
            if (gr2 == GetResult.Nothing)
                return Result.Success;
            return Result.Cancel;
        }

        Result GetStepAngle(Plane anglePlane, int numCopies)
        {
            // the entered step spans numCopies - 1 divisions of the fill angle
            int divCount = numCopies - 1;
            // With 4 items the step spans 3 divisions, so a step of 30 gives a fill of 90. A count
            // of 1 or less uses 1 division.
            if (divCount < 1)
                divCount = 1;
            var plane = anglePlane;
            var gp1 = new AngleFirstPointGetter(plane);
            gp1.SetCommandPrompt("Step angle or first reference point");
            gp1.SetDefaultNumber(StepDegrees());
            gp1.AcceptNumber(true, false);
            gp1.AcceptNothing(true);
            var gr1 = gp1.Get();
            if (gr1 == GetResult.Number)
            {
                m_step_angle = gp1.Number();
                m_degrees = m_step_angle * divCount;
                return Result.Success;
            }
            if (gr1 == GetResult.Nothing)
                return Result.Success;
            if (gr1 != GetResult.Point)
                return Result.Cancel;
            // The first reference point is projected onto the plane before the step getter uses
            // it.
            var pt1 = plane.ClosestPoint(gp1.Point());
            var gp2 = new StepAnglePointGetter();
            gp2.SetCommandPrompt("Second reference point");
            gp2.SetDefaultNumber(StepDegrees());
            // The getter's angle test reads its base point, plane and reference point, so all must
            // be set before Get.
            gp2.Constrain(plane, false);
            gp2.SetBasePoint(plane.Origin, false);
            gp2.Axis = plane.Normal;
            gp2.AnglePlane = plane;
            gp2.RefPoint = pt1;
            gp2.AcceptNumber(true, false);
            gp2.AcceptNothing(true);
            var gr2 = gp2.Get();
            if (gr2 == GetResult.Point)
            {
                // The accepted point must pass the same coplanarity and distinctness checks;
                // otherwise the step prompt cancels.
                if (!gp2.CalculatePlaneAngle(gp2.Point()))
                    return Result.Cancel;
                // The getter's angle lies between 0 and 2π radians, so a point-picked step is
                // between 0° and 360°.
                m_step_angle = RhinoMath.ToDegrees(gp2.Angle());
                m_degrees = m_step_angle * divCount;
                return Result.Success;
            }
            if (gr2 == GetResult.Number)
            {
                m_step_angle = gp2.Number();
                m_degrees = m_step_angle * divCount;
                return Result.Success;
            }
            if (gr2 == GetResult.Nothing)
                return Result.Success;
            return Result.Cancel;
        }

        // fewest decimals (0..3) at which `v` round-trips
        static int DegreeDecimals(double v)
        {
            // Tries 0 to 3 decimals, accepting a scaled value within 1e-6 of a whole number. 45
            // gives 0, 12.5 gives 1, 0.125 gives 3, and 33.333… also ends at 3 because no earlier
            // precision matches.
            for (int p = 0; p <= 3; p++)
            {
                double s = v * Math.Pow(10.0, p);
                if (Math.Abs(s - Math.Round(s)) < 1e-6)
                    return p;
            }
            return 3;
        }

        /// <summary>
        /// Draws one angle grip's feedback. The ±15° handle arc and the grip are always drawn.
        /// Ticks, degree labels, the anchor line and the value dot appear only when hovered or
        /// dragged. Sweep rings and arrowheads appear only while dragging. Angles run from zeroDir
        /// toward axis × zeroDir.
        /// </summary>
        static void DrawProtractor(DrawEventArgs args, Point3d anchor, Vector3d axis, Vector3d zeroDir,
                                           double radius, double valueDeg, Color color, Color crosshair,
                                           bool mouseOver, bool dragging, float gripRadius,
                                           string labelFormat)
        {
            // A zero or near-zero radius draws nothing at all, not even the grip point.
            if (radius <= RhinoMath.ZeroTolerance)
                return;
            // Degenerate inputs fall back to world axes so the plane and circle can still be
            // built.
            if (!axis.Unitize())
                axis = Vector3d.ZAxis;
            if (!zeroDir.Unitize())
                zeroDir = Vector3d.XAxis;
            var perp = Vector3d.CrossProduct(axis, zeroDir);
            if (!perp.Unitize())
                perp = Vector3d.YAxis;

            var plane = new Plane(anchor, zeroDir, perp);
            var circle = new Circle(plane, radius);
            double valueRad = RhinoMath.ToRadians(valueDeg);
            // Grip position on the circle at valueDeg; for example 90 lands at anchor + perp ×
            // radius.
            var grip = anchor + (zeroDir * Math.Cos(valueRad) + perp * Math.Sin(valueRad)) * radius;

            bool active = mouseOver || dragging;

            // Pixels per world unit at the anchor, found by projecting the anchor and a point one
            // camera-X unit away to the screen and measuring their distance.
            var toScreen = args.Display.Viewport.GetTransform(CoordinateSystem.World, CoordinateSystem.Screen);
            var cameraX = args.Display.Viewport.CameraX;
            if (!cameraX.Unitize())
                cameraX = Vector3d.XAxis;
            var anchorScreen = new Point3d(anchor); anchorScreen.Transform(toScreen);
            var cameraXScreen = new Point3d(anchor + cameraX); cameraXScreen.Transform(toScreen);
            var a = new Point2d(anchorScreen.X, anchorScreen.Y);
            var b = new Point2d(cameraXScreen.X, cameraXScreen.Y);
            double screenPerWorld = a.DistanceTo(b);   // ≈ anchor-to-screen scale
            // Equals pixels per unit × diameter / 360. For example 10 px per unit and radius 18
            // give 1.0.
            double degPerPixel = screenPerWorld * (radius * 2.0) / 360.0;
            double[] stepChoices = { 15.0, 5.0, 1.0, 0.5, 0.25, 0.1, 0.05, 0.025, 0.01 };
            double tickStep = 15.0;
            // The finest step whose product with degPerPixel is at least 3.5 wins. At 1.0, 15 and
            // 5 qualify but 1 does not, so ticks fall every 5°. If none qualifies the step stays
            // 15.
            foreach (double step in stepChoices)
            {
                if (degPerPixel * step >= 3.5)
                    tickStep = step;
            }

            // tick circle and labels — shown only while hovered/dragged.
            if (active)
            {
                var tickColor = Color.FromArgb(140, crosshair.R, crosshair.G, crosshair.B);
                args.Display.DrawCircle(circle, tickColor, 1);
                double[] tickSteps = { 15.0, 5.0, 1.0, 0.5, 0.25, 0.1, 0.05, 0.025, 0.01 };
                double[] tickFracs = { 0.08, 0.048, 0.029, 0.017, 0.01, 0.006, 0.0036, 0.0022, 0.0013 };
                // Rounding dd to 9 places reduces the drift from adding fractional steps, so
                // multiples are still recognized.
                for (double dd = 0.0; dd < 360.0; dd += tickStep)
                {
                    double ddNorm = Math.Round(dd, 9);
                    double tickFrac = tickFracs[tickFracs.Length - 1];
                    int tickThick = 1;
                    // Steps run coarse to fine, and the first that divides the angle sets the tick
                    // length. Multiples of 90 get 1.8× length and width 3, multiples of 45 get
                    // 1.4× and width 2, 15° and 5° ticks width 2. With 5° ticks: 30° gives 0.08 at
                    // width 2, 35° gives 0.048 at width 2, 90° gives 0.144 at width 3.
                    for (int ti = 0; ti < tickSteps.Length; ti++)
                    {
                        if (tickSteps[ti] < tickStep - 1e-9)
                            break;      // ticks finer than tickStep never draw
                        double tickMod = ddNorm % tickSteps[ti];
                        // Taking the smaller of the remainder and its complement also matches
                        // angles just under a multiple, such as 44.9999999999.
                        tickMod = Math.Min(tickMod, tickSteps[ti] - tickMod);
                        if (tickMod < 1e-9)
                        {
                            tickFrac = tickFracs[ti];
                            bool ticksNinety = Math.Abs(ddNorm % 90.0) < 1e-6;
                            bool ticksFortyFive = Math.Abs(ddNorm % 45.0) < 1e-6;
                            if (ticksNinety)
                            {
                                tickFrac *= 1.8;
                                tickThick = 3;
                                break;
                            }
                            if (ticksFortyFive)
                            {
                                tickFrac *= 1.4;
                                tickThick = 2;
                                break;
                            }
                            tickThick = (ti <= 1) ? 2 : 1;  // 15-deg or 5-deg
                            break;
                        }
                    }
                    double ddRad = RhinoMath.ToRadians(dd);
                    var tickDir = zeroDir * Math.Cos(ddRad) + perp * Math.Sin(ddRad);
                    // Ticks are drawn inward from the circle, with length equal to the fraction ×
                    // radius.
                    args.Display.DrawLine(anchor + tickDir * (radius - tickFrac * radius),
                        anchor + tickDir * radius, tickColor, tickThick);
                }
                double[] labelStepChoices = { 90.0, 45.0, 15.0, 5.0 };
                double labelDegStep = 90.0;
                // Same rule as the ticks with a 30-pixel threshold. At 1.0, 90 and 45 qualify but
                // 15 does not, so labels fall every 45°.
                foreach (double step in labelStepChoices)
                {
                    if (degPerPixel * step >= 30.0)
                        labelDegStep = step;
                }
                var labelColor = Color.FromArgb(200, crosshair.R, crosshair.G, crosshair.B);
                for (double da = 0.0; da < 360.0; da += labelDegStep)
                {
                    double dr = RhinoMath.ToRadians(da);
                    var outB = zeroDir * Math.Cos(dr) + perp * Math.Sin(dr);
                    var outPt = anchor + outB * radius;
                    var ptWorld = new Point3d(outPt);
                    ptWorld.Transform(toScreen);
                    // The outward screen direction is measured over about 5 pixels of radius. The
                    // label then sits 22 pixels beyond the circle in that direction. When the
                    // radial direction points at the camera its screen length is near zero, and
                    // that label is skipped.
                    double outAngle = 5.0 / Math.Max(screenPerWorld, 1e-6);
                    var outPt2 = anchor + outB * (radius + outAngle);
                    var pt2World = new Point3d(outPt2);
                    pt2World.Transform(toScreen);
                    double sx = pt2World.X - ptWorld.X, sy = pt2World.Y - ptWorld.Y;
                    double sLen = Math.Sqrt(sx * sx + sy * sy);
                    if (sLen < 1e-6)
                        continue;
                    sx /= sLen; sy /= sLen;
                    var labelWorldPt = new Point2d(ptWorld.X + sx * 22.0, ptWorld.Y + sy * 22.0);
                    // Labels show whole degrees with a degree sign.
                    var labelText = string.Format(CultureInfo.InvariantCulture, "{0:0}", da) + "\u00b0";
                    args.Display.Draw2dText(labelText, labelColor, labelWorldPt, true, 14);
                }
            }

            // short arc through the grip, ±15° around its direction
            var refEnd = grip;
            // The handle arc spans ±15° around the grip's direction and passes through the grip
            // itself.
            var refDir = refEnd - anchor;
            if (!refDir.Unitize())
                refDir = zeroDir;
            var halfAngle = RhinoMath.ToRadians(15.0);
            var rotPos = refDir;
            rotPos.Rotate(-halfAngle, axis);
            var rotNeg = refDir;
            rotNeg.Rotate(halfAngle, axis);

            args.Display.DrawArc(new Arc(anchor + rotPos * radius, refEnd, anchor + rotNeg * radius), color, 2);

            // while dragging show the sweep from 0° to the current value
            if (dragging)
            {
                // While dragging, lines from the anchor to the grip and to the 0° direction frame
                // the swept angle.
                args.Display.DrawLine(anchor, refEnd, color, 1);
                args.Display.DrawPoint(anchor, PointStyle.RoundActivePoint, 4, color);

                double sweepEnd = valueRad;

                double arcUsedEnd = sweepEnd;
                var fillColor = Color.FromArgb(60, color.R, color.G, color.B);
                int rings = 5;

                args.Display.DrawLine(anchor, anchor + zeroDir * radius, color, 1);

                // From about a full turn up, the sweep is drawn as five concentric circles at 1.0,
                // 0.8, 0.6, 0.4 and 0.2 of the radius.
                if (valueDeg >= 359.95)      // full 360 — sweep collapses to full circles
                {
                    for (int i = 0; i < rings; i++)
                    {
                        double frac = 1.0 - (double)i / rings;
                        var ring = new Circle(plane, radius * frac);
                        args.Display.DrawCircle(ring, fillColor, 1);
                    }
                }
                else if (arcUsedEnd > RhinoMath.ZeroTolerance)
                {
                    // Each ring is an arc through start, midpoint and end. For a 90° value the
                    // points sit at 0°, 45° and 90°, which fixes the arc's side. A zero value
                    // draws no rings, and invalid arcs are skipped.
                    for (int i = 0; i < rings; i++)
                    {
                        double frac = 1.0 - (double)i / rings;
                        double r = radius * frac;
                        double mRad = arcUsedEnd * 0.5;
                        var startDir = zeroDir;
                        var midDir = zeroDir; midDir.Transform(Transform.Rotation(mRad, axis, Point3d.Origin));
                        var endDir = zeroDir; endDir.Transform(Transform.Rotation(sweepEnd, axis, Point3d.Origin));
                        endDir.Unitize();
                        var startPt = anchor + startDir * r;
                        var midPt = anchor + midDir * r;
                        var endPt = anchor + endDir * r;
                        var arc = new Arc(startPt, midPt, endPt);
                        if (arc.IsValid)
                            args.Display.DrawArc(arc, fillColor, 1);
                    }
                }
                // translucent arrowhead ticks around the ring, starting past the sweep end
                double tickSize = radius * 0.048;
                // Four translucent triangles 90° apart, the first 20° past the sweep end, each
                // 4.8% of the radius in size.
                int tickCount = 4;
                double tickRingSpacing = RhinoMath.ToRadians(20.0);
                for (int i = 0; i < tickCount; i++)
                {
                    double aTick = sweepEnd + tickRingSpacing + 2.0 * Math.PI * i / tickCount;
                    var tickDir = zeroDir; tickDir.Transform(Transform.Rotation(aTick, axis, Point3d.Origin));
                    tickDir.Unitize();
                    var perpTick = Vector3d.CrossProduct(axis, tickDir);
                    perpTick.Unitize();
                    var tipTick = anchor + tickDir * radius + perpTick * tickSize;
                    var baseA = anchor + tickDir * radius - perpTick * tickSize * 0.5 + tickDir * tickSize * 0.5;
                    var baseB = anchor + tickDir * radius - perpTick * tickSize * 0.5 - tickDir * tickSize * 0.5;
                    args.Display.DrawPolygon(new[] { tipTick, baseA, baseB }, fillColor, filled: true);
                }
            }

            // grip
            args.Display.DrawPoint(grip, PointStyle.RoundControlPoint, gripRadius, color);

            // readout, placed 24 px above the grip on screen
            if (active)
            {
                // The value dot sits 24 screen pixels above the grip, mapped back to world space.
                // labelFormat must hold a {0} slot, and the value uses the decimal count from
                // DegreeDecimals, so 72 reads "72" and 33.333 reads "33.333".
                args.Display.DrawLine(anchor, grip, color, 1);
                args.Display.DrawPoint(anchor, PointStyle.RoundActivePoint, 4, color);
                var toWorld = args.Display.Viewport.GetTransform(CoordinateSystem.Screen, CoordinateSystem.World);
                var labelProbeScreen = new Point3d(grip); labelProbeScreen.Transform(toScreen);
                var labelPosEdit = new Point3d(labelProbeScreen.X, labelProbeScreen.Y - 24.0, labelProbeScreen.Z);
                var labelProbeWorld = new Point3d(labelPosEdit); labelProbeWorld.Transform(toWorld);
                int decimals = DegreeDecimals(valueDeg);
                args.Display.DrawDot(labelProbeWorld, string.Format(labelFormat,
                    valueDeg.ToString("F" + decimals, CultureInfo.InvariantCulture)), Color.FromArgb(50, 50, 50), Color.White);
            }
        }

        /// <summary>
        /// First-point getter for the angle prompts: constrained to the plane, with a line from the
        /// center and a tracking-colored circle through the cursor. A cursor on the center gives an
        /// invalid circle, which is not drawn.
        /// </summary>
        sealed class AngleFirstPointGetter : GetPoint
        {
            readonly Plane m_base_plane;
            readonly Color m_color;
            Circle m_circle;
            bool m_draw;

            public AngleFirstPointGetter(Plane plane)
            {
                m_base_plane = plane;
                m_color = ApplicationSettings.AppearanceSettings.TrackingColor;
                Constrain(plane, false);
                SetBasePoint(plane.Origin, true);
                DrawLineFromPoint(plane.Origin, true);
                MouseMove += OnMouseMoveHandler;
                DynamicDraw += OnDynamicDrawHandler;
            }

            void OnMouseMoveHandler(object sender, GetPointMouseEventArgs e)
            {
                var pt = e.Point;
                var radius = pt.DistanceTo(m_base_plane.Origin);
                m_circle = new Circle(m_base_plane, radius);
                m_draw = m_circle.IsValid;
            }

            void OnDynamicDrawHandler(object sender, GetPointDrawEventArgs e)
            {
                if (m_draw)
                    e.Display.DrawCircle(m_circle, m_color);
            }
        }

        /// <summary>
        /// Second-point getter that shows a signed sweep from the reference point around the
        /// center. The stored quadrant and direction let the sweep pass 180° and keep going toward
        /// 360° instead of folding back.
        /// </summary>
        sealed class AngleSweepPointGetter : GetPoint
        {
            readonly Plane m_base_plane;
            readonly Point3d m_ref_point;
            int m_quadrant; // persistent state shared across mouse moves, CalculateArc and Angle()
            /// <summary>
            /// +1 for counterclockwise about the plane normal, -1 for clockwise. Angle() applies it
            /// as the sign.
            /// </summary>
            int m_dir = 1;
            Arc m_arc;

            public AngleSweepPointGetter(Plane plane, Point3d refpt)
            {
                m_base_plane = plane;
                m_ref_point = refpt;
                Constrain(plane, false);
                SetBasePoint(plane.Origin, false);
                DrawLineFromPoint(plane.Origin, true);
                MouseMove += OnMouseMoveHandler;
                DynamicDraw += OnDynamicDrawHandler;
            }

            public double Angle()
            {
                // Signed sweep in radians from the last successful arc calculation.
                return m_arc.Angle * m_dir;
            }

            /// <summary>
            /// Works on copies of the state and stores them only when an arc is built. A cursor at
            /// the center or on the reference point keeps the previous arc and direction.
            /// </summary>
            public void CalculateArc(Point3d point)
            {
                var quadrant = m_quadrant;
                var dir = m_dir;

                if (TryCalculateArc(ref quadrant, ref dir, m_base_plane.Normal, m_base_plane.Origin, m_ref_point, point, out Arc arc))
                {
                    m_quadrant = quadrant;
                    m_dir = dir;
                    m_arc = arc;
                }
            }

            void OnMouseMoveHandler(object sender, GetPointMouseEventArgs e)
            {
                CalculateArc(e.Point);
                // The signed sweep in degrees is shown in the status bar's distance pane.
                Rhino.UI.StatusBar.SetPointPane(e.Point);
                Rhino.UI.StatusBar.SetDistancePane(m_arc.AngleDegrees * m_dir);
            }

            /// <summary>
            /// Draws the arc, the start ray 1.5 times the radius, and the end ray at 1.5 times the
            /// radius or out to the cursor if that is farther.
            /// </summary>
            void OnDynamicDrawHandler(object sender, GetPointDrawEventArgs e)
            {
                if (!m_arc.IsValid)
                    return;
                var color = ApplicationSettings.AppearanceSettings.TrackingColor;
                e.Display.DrawArc(m_arc, color);
                var pt = m_arc.StartPoint;
                var v = (pt - m_arc.Center) * 1.5;
                e.Display.DrawLine(m_arc.Center, m_arc.Center + v, color);
                v = (m_arc.EndPoint - m_arc.Center) * 1.5;
                var w = e.CurrentPoint - m_arc.Center;
                if (w.SquareLength > v.SquareLength)
                    v = w;
                e.Display.DrawLine(m_arc.Center, m_arc.Center + v, color);
                e.Display.DrawPoint(m_arc.Center, color);
                e.Display.DrawPoint(pt, color);
            }

            /// <summary>
            /// The radius is the distance to the reference point. The first call picks the
            /// direction from the cursor's side. Crossing the reference ray between quadrants 1 and
            /// 4 reverses it; crossing at 180° (2 to 3) does not. With direction +1 and the cursor
            /// at 225°, acos gives 135°, which becomes 360 - 135 = 225°.
            /// </summary>
            static bool TryCalculateArc(ref int quadrant, ref int dir, Vector3d n, Point3d p1, Point3d p2, Point3d p3, out Arc arc)
            {
                arc = new Arc();
                var v0 = p2 - p1;
                var v1 = p3 - p1;
                if (v0.IsTiny() || v1.IsTiny())
                    return false;

                var len = v0.Length;        // radius

                var q = WhichQuadrant(n, p1, p2, p3);

                // quadrant 0 means no previous sample: quadrants 1 and 2 start counterclockwise, 3
                // and 4 clockwise.
                if (quadrant == 0)
                    dir = q < 3 ? 1 : -1;
                else if ((quadrant == 1 && q == 4 && dir == 1) || (quadrant == 4 && q == 1 && dir == -1))
                    dir = -dir;

                quadrant = q;

                v0.Unitize();
                v1.Unitize();
                double angle = Math.Acos(Clamp(v0 * v1, -1.0, 1.0));

                // The arc plane's Y axis turns toward the chosen direction, so a positive arc
                // angle sweeps that way.
                v1 = (dir > 0) ? Vector3d.CrossProduct(n, v0) : Vector3d.CrossProduct(-n, v0);

                var pln = new Plane(p1, v0, v1);
                if (!pln.IsValid)
                    return false;

                // A cursor on the side opposite the direction gives the reflex angle, 2π minus the
                // acos value.
                if ((dir == 1 && q > 2) || (dir == -1 && q < 3))
                    angle = 2 * Math.PI - angle;

                arc = new Arc(pln, len, angle);

                return arc.IsValid;
            }

            /// <summary>
            /// Quadrants around the reference ray, counting counterclockwise about n: 1 ahead-left,
            /// 2 behind-left, 3 behind-right, 4 ahead-right. Zero dot products count as the
            /// positive side.
            /// </summary>
            static int WhichQuadrant(Vector3d n, Point3d p1, Point3d p2, Point3d p3)
            {
                var v0 = p2 - p1;
                var v1 = p3 - p1;
                var v2 = Vector3d.CrossProduct(n, v0);

                var d0 = v0 * v1;
                var d1 = v2 * v1;

                if (d0 >= 0)
                    return d1 >= 0 ? 1 : 4;
                return d1 >= 0 ? 2 : 3;
            }
        }

        /// <summary>
        /// Point getter that measures the angle from a reference point to the cursor around a base
        /// point in AnglePlane, from 0 to 2π. Axis, AnglePlane and RefPoint must be set before Get,
        /// because the mouse handler uses them.
        /// </summary>
        sealed class StepAnglePointGetter : GetPoint
        {
            public Vector3d Axis { get; set; }
            public Plane AnglePlane { get; set; }
            public Point3d RefPoint { get; set; }
            Point3d m_basept;
            Arc m_arc;
            double m_angle;
            bool m_draw_arc;

            public StepAnglePointGetter()
            {
                MouseMove += OnMouseMoveHandler;
                DynamicDraw += OnDynamicDrawHandler;
            }

            public double Angle()
            {
                return m_angle;
            }

            /// <summary>
            /// Keeps its own copy of the base point for the angle test. It hides rather than
            /// overrides the base method, so only calls made through this type update that copy.
            /// </summary>
            public new void SetBasePoint(Point3d pt, bool showDistanceInStatusBar)
            {
                m_basept = pt;
                base.SetBasePoint(pt, showDistanceInStatusBar);
            }

            /// <summary>
            /// Returns false unless the base, reference and given points lie within 1e-6 of the
            /// plane and the base differs from the other two. With the reference along +X, the
            /// point along -Y and the normal +Z, the acos value is 90°. The point is on the
            /// negative side of the +Y test plane, so the result is 270°.
            /// </summary>
            public bool CalculatePlaneAngle(Point3d pt)
            {
                if (Math.Abs(AnglePlane.DistanceTo(m_basept)) > 0.000001)
                    return false;
                if (Math.Abs(AnglePlane.DistanceTo(RefPoint)) > 0.000001)
                    return false;
                if (Math.Abs(AnglePlane.DistanceTo(pt)) > 0.000001)
                    return false;
                if (m_basept == RefPoint || m_basept == pt)
                    return false;
                var v1 = pt - m_basept;
                v1.Unitize();
                var v0 = RefPoint - m_basept;
                var d = v0.Length;
                v0.Unitize();
                var angle = Math.Acos(Clamp(v0 * v1, -1.0, 1.0));
                // X × Y gives the plane normal, so v1 is the in-plane direction 90°
                // counterclockwise from the reference.
                var x = Vector3d.CrossProduct(AnglePlane.XAxis, AnglePlane.YAxis);
                x.Unitize();
                v1 = Vector3d.CrossProduct(x, v0);
                v1.Unitize();
                var plane = new Plane(m_basept, v1);
                if (plane.DistanceTo(pt) < 0.0)
                    angle = 2.0 * Math.PI - angle;
                m_angle = angle;
                plane = new Plane(AnglePlane.Origin, v0, v1);
                // The preview arc has the reference distance as radius and starts at the reference
                // direction.
                m_arc = new Arc(plane, d, m_angle);
                m_draw_arc = m_arc.IsValid;
                return true;
            }

            void OnMouseMoveHandler(object sender, GetPointMouseEventArgs e)
            {
                // The status bar's number pane shows the angle in degrees only while the test
                // passes.
                if (CalculatePlaneAngle(e.Point))
                {
                    Rhino.UI.StatusBar.SetNumberPane(RhinoMath.ToDegrees(m_angle));
                }
            }

            void OnDynamicDrawHandler(object sender, GetPointDrawEventArgs e)
            {
                if (!m_draw_arc)
                    return;
                var color = ApplicationSettings.AppearanceSettings.TrackingColor;
                e.Display.DrawArc(m_arc, color);
                var pt = m_arc.StartPoint;
                var v = (pt - m_arc.Center) * 1.5;
                e.Display.DrawLine(m_arc.Center, m_arc.Center + v, color);
                v = (m_arc.EndPoint - m_arc.Center) * 1.5;
                var w = e.CurrentPoint - m_arc.Center;
                if (w.SquareLength > v.SquareLength)
                    v = w;
                e.Display.DrawLine(m_arc.Center, m_arc.Center + v, color);
                e.Display.DrawPoint(m_arc.Center, color);
                e.Display.DrawPoint(pt, color);
            }
        }

        // continuous drag-angle grip on a circle around the anchor. Hovering
        // reveals the full protractor (ticks + outer labels); dragging adds an
        // anchor→grip line and the sweep fill.
        sealed class PolarAngleGrip : GripUserInterfaceObject
        {
            /// <summary>
            /// Getter for the stored value, in degrees, that the grip shows; the grip does not keep
            /// it between drags.
            /// </summary>
            readonly Func<double> m_get_angle;
            readonly Func<Plane> m_get_plane;
            readonly Func<double> m_get_radius;
            readonly Action<double> m_on_angle;
            readonly Action<MouseState, Point3d> m_on_double_click;
            readonly Color m_crosshair;
            readonly string m_label;
            /// <summary>
            /// When set, a drag that is moving forward snaps to 360 from 356 up, and one moving
            /// backward snaps to 0 from 4 down.
            /// </summary>
            readonly bool m_snap_seam;

            Point3d m_anchor;
            Vector3d m_axis_n, m_u0, m_v0;
            Circle m_circle;
            double m_radius;
            bool m_is_dragging;
            bool m_is_mouse_over;
            /// <summary>
            /// Value built up from per-sample deltas during a drag, and the raw cursor angle of the
            /// previous sample.
            /// </summary>
            double m_drag_value, m_drag_prev_raw;
            int m_drag_dir;   // sign of the last nonzero per-sample delta (+1/-1), 0 until set

            public PolarAngleGrip(Func<double> getAngle, Func<Plane> getPlane, Func<double> getRadius,
                                  Action<double> onAngle, Action<MouseState, Point3d> onDoubleClick,
                                  Color gripColor, Color crosshairColor, string label, bool snapSeam)
                : base(Point3d.Origin)
            {
                m_get_angle = getAngle;
                m_get_plane = getPlane;
                m_get_radius = getRadius;
                m_on_angle = onAngle;
                m_on_double_click = onDoubleClick;
                m_crosshair = crosshairColor;
                m_label = label;
                m_snap_seam = snapSeam;
                GripColor = gripColor;
                GripFillColor = gripColor;
                GripRadius = 4.0f;
                UpdateGripLocation();
            }

            /// <summary>
            /// Skipped during a drag, so the anchor, basis and circle stay fixed under the mouse
            /// even while callbacks refresh the other grips. The circle constraint keeps drags on
            /// the ring.
            /// </summary>
            public void UpdateGripLocation()
            {
                if (m_is_dragging)
                    return;
                var plane = m_get_plane();
                m_anchor = plane.Origin;
                m_radius = m_get_radius();
                m_axis_n = plane.ZAxis;
                if (!m_axis_n.Unitize())
                    m_axis_n = Vector3d.ZAxis;
                m_u0 = plane.XAxis;
                if (!m_u0.Unitize())
                    m_u0 = Vector3d.XAxis;
                m_v0 = Vector3d.CrossProduct(m_axis_n, m_u0);
                if (!m_v0.Unitize())
                    m_v0 = Vector3d.YAxis;
                var plane2 = new Plane(m_anchor, m_u0, m_v0);
                m_circle = new Circle(plane2, m_radius);
                Constrain(m_circle);
                GripLocation = HandleAt(m_get_angle());
            }

            Point3d HandleAt(double deg)
            {
                // Angle 0 is the ring plane's X direction and 90 its Y direction.
                double angle_R = RhinoMath.ToRadians(deg);
                var dir = m_u0 * Math.Cos(angle_R) + m_v0 * Math.Sin(angle_R);
                if (!dir.Unitize())
                    dir = m_u0;
                return m_anchor + dir * m_radius;
            }

            // 0-360 angle of `p` around the anchor, measured in the m_u0/m_v0 basis
            double RawAngle(Point3d p)
            {
                // Atan2 gives -180 to 180; negatives are shifted up, so a point along -m_v0 reads
                // 270. A point on the axis falls back to 0.
                var v = p - m_anchor;
                v -= (v * m_axis_n) * m_axis_n;   // project onto the theta plane
                if (!v.Unitize())
                    v = m_u0;
                double a = RhinoMath.ToDegrees(Math.Atan2(v * m_v0, v * m_u0));
                if (a < 0.0)
                    a += 360.0;
                return a;
            }

            /// <summary>
            /// Drags add up per-sample changes instead of jumping to the cursor's raw angle, so 360
            /// stays reachable and direction is known at the 0/360 seam. From value 350 with raw
            /// moving 355 to 5, the delta is -350 + 360 = 10 and the value becomes 360; another +5
            /// wraps to 5.
            /// </summary>
            protected override void OnDrag(Point3d newLocation, MouseState mouse)
            {
                double raw = RawAngle(newLocation);
                if (!m_is_dragging)
                {
                    m_is_dragging = true;
                    // The first sample starts from the stored value, so grabbing the grip slightly
                    // off-center does not change the value.
                    m_drag_value = m_get_angle();     // start from the current value, not the raw grip angle
                    m_drag_prev_raw = raw;
                    m_drag_dir = 0;
                }
                // The ±180 wrap assumes the cursor moves less than half a turn between samples.
                double delta = raw - m_drag_prev_raw;  // signed per-sample delta, wrap at +/-180
                if (delta > 180.0)
                    delta -= 360.0;
                if (delta < -180.0)
                    delta += 360.0;
                m_drag_prev_raw = raw;
                // The dead zone only decides the drag direction used for seam snapping; small
                // deltas are still added to the value.
                if (delta > 0.05)                      // dead zone: ignore motion under this
                    m_drag_dir = 1;
                else if (delta < -0.05)
                    m_drag_dir = -1;
                m_drag_value += delta;                 // accumulate instead of snapping to raw
                while (m_drag_value > 360.0) m_drag_value -= 360.0;
                while (m_drag_value < 0.0) m_drag_value += 360.0;

                double v = m_drag_value;
                // Shift rounds to the nearest 15°, for example 52 to 45 and 53 to 60, and
                // overrides seam snapping.
                if ((Eto.Forms.Keyboard.Modifiers & Eto.Forms.Keys.Shift) != 0)      // Shift snaps to 15°
                {
                    v = Math.Round(v / 15.0) * 15.0;
                    while (v > 360.0) v -= 360.0;
                    while (v < 0.0) v += 360.0;
                }
                else if (m_snap_seam)                           // seam snap: 356-360 -> 360, 4-0 -> 0
                {
                    if (m_drag_dir > 0 && v >= 356.0)
                        v = 360.0;
                    else if (m_drag_dir < 0 && v <= 4.0)
                        v = 0.0;
                }
                // The callback runs refreshFeedback, whose grip update returns early here because
                // dragging is set. The grip is then placed at the snapped value, not at the
                // cursor.
                m_on_angle(v);
                GripLocation = HandleAt(v);
            }

            protected override void OnMouseUp(MouseState mouse)
            {
                // Ends the drag and re-reads the stored value, so the grip matches what the
                // callbacks finally kept.
                m_is_dragging = false;
                UpdateGripLocation();
                base.OnMouseUp(mouse);
            }

            protected override void OnMouseDoubleClick(MouseState mouse)
            {
                // The callback receives the grip's world location, which the popup uses as its
                // anchor.
                if (m_on_double_click is not null)
                    m_on_double_click(mouse, GripLocation);
                base.OnMouseDoubleClick(mouse);
            }

            /// <summary>
            /// Records the hover state for drawing; the hit test result itself comes from the base
            /// class.
            /// </summary>
            protected override bool IsMouseOver(MouseState mouse)
            {
                var over = mouse.IsMouseOver(GripLocation);
                if (over != m_is_mouse_over)
                    m_is_mouse_over = over;
                return base.IsMouseOver(mouse);
            }

            protected override void OnDraw(DrawEventArgs args)
            {
                // Draws from the stored value rather than the drag value, so the protractor shows
                // what the command holds.
                DrawProtractor(args, m_anchor, m_axis_n, m_u0, m_radius, m_get_angle(),
                           GripColor, m_crosshair, m_is_mouse_over, m_is_dragging,
                           GripRadius, m_label);

                // Hovered or dragged grips fill with the crosshair color, otherwise with the grip
                // color.
                GripFillColor = (m_is_mouse_over || m_is_dragging) ? m_crosshair : GripColor;
                base.OnDraw(args);
            }
        }

        // center grip, projected onto its constraint plane while dragged.
        // double-click asks the command for a picked center point.
        sealed class PolarCenterGrip : GripUserInterfaceObject
        {
            /// <summary>
            /// Plane fixed at construction. Drags are projected onto it, and its X and Y axes
            /// orient the hover tethers.
            /// </summary>
            readonly Plane m_plane;
            readonly Func<Point3d> m_get_center;
            readonly Action<Point3d> m_set_center;
            readonly Action m_request_point;
            bool m_dragging;
            bool m_mouse_over;

            public PolarCenterGrip(Plane constraintPlane, Func<Point3d> getCenter,
                                   Action<Point3d> setCenter, Action requestPoint, Color color) : base(Point3d.Origin)
            {
                m_plane = constraintPlane;
                m_get_center = getCenter;
                m_set_center = setCenter;
                m_request_point = requestPoint;
                GripColor = color;
                GripFillColor = color;
                GripRadius = 4.0f;
                GripShape = GripUserInterfaceObjectShape.Sphere;
                // Starts at the command's current center.
                UpdateGripLocation();
            }

            public void UpdateGripLocation()
            {
                // During a drag the grip follows the cursor instead of the stored center.
                if (!m_dragging)
                    GripLocation = m_get_center();
            }

            /// <summary>
            /// Each drag sample is projected onto the plane and passed to the command at once, so
            /// the preview and ring grips follow live. An invalid plane passes the raw location
            /// through.
            /// </summary>
            protected override void OnDrag(Point3d newLocation, MouseState mouse)
            {
                m_dragging = true;
                // project onto the plane so the center never leaves it
                var land = m_plane.IsValid ? m_plane.ClosestPoint(newLocation) : newLocation;
                GripLocation = land;
                m_set_center(land);
                base.OnDrag(land, mouse);
            }

            protected override void OnMouseUp(MouseState mouse)
            {
                m_dragging = false;
                UpdateGripLocation();
                base.OnMouseUp(mouse);
            }

            /// <summary>
            /// Double-click only asks the command for a picked point; the pick itself runs in the
            /// command loop.
            /// </summary>
            protected override void OnMouseDoubleClick(MouseState mouse)
            {
                if (m_request_point is not null)
                    m_request_point();
                base.OnMouseDoubleClick(mouse);
            }

            protected override bool IsMouseOver(MouseState mouse)
            {
                var over = base.IsMouseOver(mouse);
                if (over != m_mouse_over)
                    m_mouse_over = over;
                return over;
            }

            protected override void OnDraw(DrawEventArgs args)
            {
                // extra feedback only while hovered/dragged
                if (!m_mouse_over && !m_dragging)
                {
                    // Without hover or drag only the base grip is drawn.
                    base.OnDraw(args);
                    return;
                }

                var vp = args.Display.Viewport;
                // targetRadius is the world length of GripRadius + 4 pixels at the grip. Tethers
                // run from there outward for another 0.75 of that length, along both plane axes in
                // both directions.
                var toWorld = vp.GetTransform(CoordinateSystem.Screen, CoordinateSystem.World);
                var toScreen = vp.GetTransform(CoordinateSystem.World, CoordinateSystem.Screen);

                var centerScreen = new Point3d(GripLocation); centerScreen.Transform(toScreen);
                var offsetPtWorld = new Point3d(centerScreen.X + GripRadius + 4.0, centerScreen.Y, centerScreen.Z);
                offsetPtWorld.Transform(toWorld);
                double targetRadius = (offsetPtWorld - GripLocation).Length;  // ~ pick-box size on screen
                double tetherLength = targetRadius * 0.75;

                foreach (var axis in new[] { m_plane.XAxis, m_plane.YAxis })
                {
                    args.Display.DrawLine(GripLocation + axis * targetRadius, GripLocation + axis * (targetRadius + tetherLength),
                                          GripColor, 1);
                    args.Display.DrawLine(GripLocation - axis * targetRadius, GripLocation - axis * (targetRadius + tetherLength),
                                          GripColor, 1);
                }

                // live readout, offset from the grip so it doesn't cover the handle
                var labelScreen = new Point3d(GripLocation);
                // The readout is placed 20 screen pixels above the grip and mapped back to world
                // space, and shows the center to three decimals.
                labelScreen.Transform(toScreen);
                labelScreen.Y -= 20.0;
                var labelAnchor = new Point3d(labelScreen);
                labelAnchor.Transform(toWorld);
                args.Display.DrawDot(labelAnchor, string.Format(CultureInfo.InvariantCulture,
                    "Center  X: {0:0.###}  Y: {1:0.###}  Z: {2:0.###}",
                    GripLocation.X, GripLocation.Y, GripLocation.Z),
                    Color.FromArgb(50, 50, 50), Color.White);

                base.OnDraw(args);
            }
        }

        /// <summary>
        /// Grip one step from the start of the ring, at the second copy's position. Dragging it
        /// sets the item count from the angle the cursor makes with the start direction.
        /// </summary>
        sealed class PolarCountGrip : GripUserInterfaceObject
        {
            /// <summary>
            /// Drags are clamped to 2 through 999 items.
            /// </summary>
            const int MinCount = 2;
            const int MaxCount = 999;

            readonly Func<int> m_get_count;
            readonly Func<double> m_get_fill;
            readonly Func<Plane> m_get_plane;
            readonly Func<double> m_get_radius;
            readonly Action<int> m_on_count;
            readonly Action<MouseState, Point3d> m_on_double_click;
            Point3d m_anchor;
            Vector3d m_axis_n, m_u0, m_v0;
            Circle m_circle;
            double m_radius;
            bool m_is_dragging;
            bool m_is_mouse_over;

            public PolarCountGrip(Func<int> getCount, Func<double> getFill,
                                  Func<Plane> getPlane, Func<double> getRadius,
                                  Action<int> onCount,
                                  Action<MouseState, Point3d> onDoubleClick, Color gripColor)
                : base(Point3d.Origin)
            {
                m_get_count = getCount;
                m_get_fill = getFill;
                m_get_plane = getPlane;
                m_get_radius = getRadius;
                m_on_count = onCount;
                m_on_double_click = onDoubleClick;
                GripColor = gripColor;
                GripFillColor = gripColor;
                GripRadius = 4.0f;
                UpdateGripLocation();
            }

            double StepDeg()
            {
                // Counts below 2 are read as 2, matching StepDegrees.
                int count = Math.Max(2, m_get_count());
                return StepDegrees(m_get_fill(), count);
            }

            public void UpdateGripLocation()
            {
                // Not moved during a drag; OnDrag places the grip itself.
                if (m_is_dragging)
                    return;
                var plane = m_get_plane();
                m_anchor = plane.Origin;
                m_radius = m_get_radius();
                m_axis_n = plane.ZAxis;
                if (!m_axis_n.Unitize())
                    m_axis_n = Vector3d.ZAxis;
                m_u0 = plane.XAxis;
                if (!m_u0.Unitize())
                    m_u0 = Vector3d.XAxis;
                m_v0 = Vector3d.CrossProduct(m_axis_n, m_u0);
                if (!m_v0.Unitize())
                    m_v0 = Vector3d.YAxis;
                var plane2 = new Plane(m_anchor, m_u0, m_v0);
                m_circle = new Circle(plane2, m_radius);
                Constrain(m_circle);
                // grip sits at the second copy's position, one step from the start
                GripLocation = HandleAt(StepDeg());
            }

            /// <summary>
            /// Same angle convention as the angle grip: 0 along the ring plane's X axis, 90 along
            /// Y.
            /// </summary>
            Point3d HandleAt(double deg)
            {
                double rad = RhinoMath.ToRadians(deg);
                var dir = m_u0 * Math.Cos(rad) + m_v0 * Math.Sin(rad);
                if (!dir.Unitize())
                    dir = m_u0;
                return m_anchor + dir * m_radius;
            }

            /// <summary>
            /// The cursor angle is floored at 0.5°, so a cursor on or just past the start gives a
            /// large finite count before clamping. Full circle with the cursor at 45° gives 360 /
            /// 45 = 8 items; a 180° fill with the cursor at 45° gives 180 / 45 + 1 = 5.
            /// </summary>
            protected override void OnDrag(Point3d newLocation, MouseState mouse)
            {
                m_is_dragging = true;
                var v = newLocation - m_anchor;
                v -= (v * m_axis_n) * m_axis_n; // project onto the theta plane
                if (!v.Unitize())
                    v = m_u0;
                double a = RhinoMath.ToDegrees(Math.Atan2(v * m_v0, v * m_u0));
                if (a < 0.0)
                    a += 360.0;
                if (a < 0.5)
                    a = 0.5;

                // full circle: Count = round(360 / step); arc: Count = round(fill / step) + 1
                double absFill = Math.Abs(m_get_fill());
                // The full-circle test uses an exact 360, like StepDegrees, so the count and the
                // step formula agree.
                int n = absFill == 360.0
                    ? (int)Math.Round(360.0 / a)
                    : (int)Math.Round(absFill / a) + 1;
                n = (int)Clamp(n, MinCount, MaxCount);
                // The grip jumps to the quantized step, not the cursor. With a full circle and the
                // cursor at 50°, round(7.2) gives 7 items and the grip sits near 51.43°.
                m_on_count(n);
                GripLocation = HandleAt(StepDeg());
            }

            protected override void OnMouseUp(MouseState mouse)
            {
                // Ends the drag and re-reads the count and fill so the grip matches the stored
                // state.
                m_is_dragging = false;
                UpdateGripLocation();
                base.OnMouseUp(mouse);
            }

            protected override void OnMouseDoubleClick(MouseState mouse)
            {
                if (m_on_double_click is not null)
                    m_on_double_click(mouse, GripLocation);
                base.OnMouseDoubleClick(mouse);
            }

            /// <summary>
            /// Hover is tracked for drawing; the base class decides the actual hit test.
            /// </summary>
            protected override bool IsMouseOver(MouseState mouse)
            {
                var over = mouse.IsMouseOver(GripLocation);
                if (over != m_is_mouse_over)
                    m_is_mouse_over = over;
                return base.IsMouseOver(mouse);
            }

            protected override void OnDraw(DrawEventArgs args)
            {
                // while hovered/dragged: ring of copy positions, anchor-to-grip line, "Items: N" dot
                if (m_is_mouse_over || m_is_dragging)
                {
                    // Shows every copy position on the ring, from index 0 at the start, as faint
                    // points, plus a line from the anchor to the grip.
                    var tickColor = Color.FromArgb(120, GripColor.R, GripColor.G, GripColor.B);
                    args.Display.DrawCircle(m_circle, tickColor, 1);
                    int count = Math.Max(2, m_get_count());
                    double stepDeg = StepDeg();
                    for (int i = 0; i < count; i++)
                        args.Display.DrawPoint(HandleAt(stepDeg * i), PointStyle.RoundControlPoint, 3.0f, tickColor);
                    args.Display.DrawLine(m_anchor, GripLocation, GripColor, 1);
                    var viewport = args.Display.Viewport;
                    var labelPos = GripLocation;
                    // The label is moved 50 screen pixels along the camera's up direction. The
                    // pixels-per-unit scale at the grip turns that into a world distance, and
                    // without a valid scale the label stays on the grip.
                    if (viewport.GetWorldToScreenScale(labelPos, out double pixelsPerUnit) && pixelsPerUnit > 0.0)
                    {
                        double offsetDeg = 50.0 / pixelsPerUnit;
                        labelPos += viewport.CameraY * offsetDeg;
                    }
                    args.Display.DrawDot(labelPos, string.Format(CultureInfo.InvariantCulture, "Items: {0}", m_get_count()),
                                         Color.FromArgb(50, 50, 50), Color.White);
                }

                base.OnDraw(args);
            }
        }

        /// <summary>
        /// Arrow grip on a line along the axis through the last copy's ring point. Its height is
        /// lift + ZOffset × (Items - 1), which matches the last copy's rise in the conduit, where
        /// index Items-1 rises ZOffset × i.
        /// </summary>
        sealed class PolarZOffsetGrip : DirectionGripUserInterfaceObject
        {
            const double SnapIncrement = 0.1;   // Shift-drag snap step

            /// <summary>
            /// Delegates read the command's offset, count, ring plane, radius, fill and lift each
            /// time the grip updates.
            /// </summary>
            readonly Func<double> m_get_offset;
            readonly Func<int> m_get_count;
            readonly Func<Plane> m_get_plane;
            readonly Func<double> m_get_radius;
            readonly Func<double> m_get_fill;
            readonly Func<double> m_get_lift;
            readonly Action<double> m_on_offset;
            readonly Action<MouseState, Point3d> m_on_double_click;

            Point3d m_base;   // last copy's point at z=0
            Vector3d m_axis;
            bool m_is_dragging;
            bool m_is_mouse_over;

            public PolarZOffsetGrip(Func<double> getOffset, Func<int> getCount, Func<Plane> getPlane,
                                    Func<double> getRadius, Func<double> getFill, Func<double> getLift,
                                    Action<double> onOffset,
                                    Action<MouseState, Point3d> onDoubleClick, Color gripColor) : base(Point3d.Origin, Vector3d.ZAxis)
            {
                m_get_offset = getOffset;
                m_get_count = getCount;
                m_get_plane = getPlane;
                m_get_radius = getRadius;
                m_get_fill = getFill;
                m_get_lift = getLift;
                m_on_offset = onOffset;
                m_on_double_click = onDoubleClick;
                GripColor = gripColor;
                GripFillColor = gripColor;
                GripRadius = 2.0f;
                // The grip is drawn as a cone arrow pointing along the axis.
                ArrowRadius = 4.0f;
                ArrowShape = GripUserInterfaceObjectShape.Cone;
                UpdateGripLocation();
            }

            // rises total over the last copy = (copies - 1)
            private int Rises()
            {
                // Number of rises up to the last copy: 5 items give 4, and a count below 2 still
                // gives 1, so OnDrag never divides by zero.
                return Math.Max(1, Math.Max(2, m_get_count()) - 1);
            }

            // Last copy's point in world = origin + radius * unit(last copy angle),
            // in the ring plane.
            private Point3d LastCopyPoint(Plane ringPlane, double radius)
            {
                // Places the last copy at (Items - 1) steps around the ring. A 360 fill with 4
                // items has a 90° step, so it lands at 270°; a 180 fill with 3 items lands at
                // 180°.
                var xAxis = ringPlane.XAxis;
                if (!xAxis.Unitize())
                    xAxis = Vector3d.XAxis;
                var yAxis = ringPlane.YAxis;
                if (!yAxis.Unitize())
                    yAxis = Vector3d.YAxis;
                int count = Math.Max(2, m_get_count());
                var stepDeg = StepDegrees(m_get_fill(), count);
                var totalRad = RhinoMath.ToRadians(stepDeg * (count - 1));
                var lastDir = xAxis * Math.Cos(totalRad) + yAxis * Math.Sin(totalRad);
                if (!lastDir.Unitize())
                    lastDir = xAxis;
                return ringPlane.Origin + lastDir * radius;
            }

            public void UpdateGripLocation()
            {
                // Frozen during a drag, so the base point and axis do not shift under the mouse.
                if (m_is_dragging)
                    return;
                var plane = m_get_plane();
                m_axis = plane.ZAxis;
                if (!m_axis.Unitize())
                    m_axis = Vector3d.ZAxis;
                m_base = LastCopyPoint(plane, m_get_radius());
                GripDirection = m_axis;
                GripLocation = m_base + m_axis * (m_get_lift() + m_get_offset() * Rises());
                // A line a million units each way along the axis serves as the drag constraint.
                var line = new Line(m_base - m_axis * 1e6, m_base + m_axis * 1e6);  // line constraint along the axis
                Constrain(line);
            }

            /// <summary>
            /// The drag height along the axis, minus the lift, is split across the rises. With 4
            /// rises and the cursor 10 units above the base, the offset is 2.5. Shift rounds to
            /// 0.1, so 2.53 becomes 2.5.
            /// </summary>
            protected override void OnDrag(Point3d newLocation, MouseState mouse)
            {
                m_is_dragging = true;
                // grip point = base + axis * (lift + ZOffset * Rises)
                int risesInt = Rises();
                double lift = m_get_lift();
                double off = ((newLocation - m_base) * m_axis - lift) / risesInt;
                if ((Eto.Forms.Keyboard.Modifiers & Eto.Forms.Keys.Shift) != 0)
                    off = Math.Round(off / SnapIncrement) * SnapIncrement;
                m_on_offset(off);
                GripDirection = m_axis;
                // The grip is placed at the height the snapped offset produces, not at the raw
                // cursor position.
                GripLocation = m_base + m_axis * (lift + off * risesInt);
            }

            protected override void OnMouseUp(MouseState mouse)
            {
                // Ends the drag and repositions from the stored offset and the current ring.
                m_is_dragging = false;
                UpdateGripLocation();
                base.OnMouseUp(mouse);
            }

            protected override void OnMouseDoubleClick(MouseState mouse)
            {
                if (m_on_double_click is not null)
                    m_on_double_click(mouse, GripLocation);
                base.OnMouseDoubleClick(mouse);
            }

            protected override bool IsMouseOver(MouseState mouse)
            {
                // Unlike the ring grips, hover here is the base hit test result itself.
                var over = base.IsMouseOver(mouse);
                if (over != m_is_mouse_over)
                    m_is_mouse_over = over;
                return over;
            }

            protected override void OnDraw(DrawEventArgs args)
            {
                // live value readout while hovered or dragged
                if (m_is_mouse_over || m_is_dragging)
                {
                    // Same label placement as the count grip: 50 screen pixels along the camera's
                    // up direction.
                    var viewport = args.Display.Viewport;
                    var labelPos = GripLocation;
                    if (viewport.GetWorldToScreenScale(labelPos, out double pixelsPerUnit) && pixelsPerUnit > 0.0)
                    {
                        double offsetDeg = 50.0 / pixelsPerUnit;
                        labelPos += viewport.CameraY * offsetDeg;
                    }
                    // The offset is shown with the document's model unit name.
                    var unitLabel = Rhino.UI.Localization.UnitSystemName(args.RhinoDoc.ModelUnitSystem, false, false, true);
                    args.Display.DrawDot(labelPos, string.Format(CultureInfo.InvariantCulture, "ZOffset: {0:0.###} {1}",
                                                                 m_get_offset(), unitLabel),
                                         Color.FromArgb(50, 50, 50), Color.White);
                }

                base.OnDraw(args);
            }
        }
    }
}
