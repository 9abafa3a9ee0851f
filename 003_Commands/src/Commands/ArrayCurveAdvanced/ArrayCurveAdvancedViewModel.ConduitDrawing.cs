/*
 * Draws the live preview of the transformed copies and supplies the viewport grips and popup
 * editor used to adjust them. The conduit reports a bounding box around the target curve and the
 * copies. It draws shaded copies in PostDrawObjects and non-meshable curve or point objects in
 * DrawOverlay, each time for the main Transforms list first and then for each additional transform
 * set. PointGrip slides along the view model's TargetCurve, writing a curve parameter through its
 * setter delegate and labelling itself with percent, range and inset. AxisSizeGrip is a direction
 * grip that carries size inputs. A double-click on either grip asks the view model to show a
 * GripValuePopup, whose numeric boxes are set up by GripPopupInput callbacks and bound to
 * view-model properties.
 */
using Eto.Drawing;
using Eto.Forms;
using Rhino;
using Rhino.Display;
using Rhino.DocObjects;
using Rhino.Geometry;
using Rhino.UI;
using Rhino.UI.Controls;
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;

namespace Commands.Commands.ArrayCurveAdvanced
{
    public partial class ArrayCurveAdvancedViewModel : ViewModel
    {
        #region conduit
        public partial class ArrayCurveAdvancedConduit : DisplayConduit
        {
            /// <summary>
            /// Builds one box covering the target curve and the transformed copies, so the viewport
            /// does not clip the preview. Only the first source branch whose data is available
            /// contributes, tried in this order: the stored object bounding box, the preview mesh,
            /// the instance definition's objects, then the Rhino objects. Each branch transforms
            /// the untransformed source box by each entry in Transforms and unions the result.
            /// </summary>
            protected override void CalculateBoundingBox(CalculateBoundingBoxEventArgs e)
            {
                // Empty is invalid until something is unioned into it, which lets the final
                // IsValid check skip IncludeBoundingBox when nothing was found.
                BoundingBox bbox = BoundingBox.Empty;

                //ViewModel Target Curve
                {
                    BoundingBox tc_BBox = TargetCurveBoundingBox;
                    if (tc_BBox.IsValid)
                    {
                        bbox.Union(TargetCurveBoundingBox);
                    }
                }
                //Input Target Object based on Input Type
                BoundingBox sourceObjectBoundingBox = ObjectBoundingBox;
                // Every source branch requires at least one transform; with an empty Transforms
                // list only the target curve and the additional sets can widen the box.
                if (sourceObjectBoundingBox.IsValid && Transforms.Count > 0)
                {
                    foreach (var t in Transforms)
                    {
                        // BoundingBox is a struct, so each transform starts from a fresh
                        // untransformed copy rather than from the previous iteration's result.
                        BoundingBox bb = ObjectBoundingBox;
                        bb.Transform(t);
                        bbox.Union(bb);
                    }
                }
                else if (PreviewObject is object && PreviewObject.IsValid  && Transforms.Count > 0)
                {
                    // Accurate box of the preview mesh in its own coordinates; it is copied per
                    // transform because BoundingBox.Transform changes the box in place.
                    BoundingBox bb_source = PreviewObject.GetBoundingBox(true);
                    foreach (Transform t in Transforms)
                    {
                        BoundingBox bb = bb_source;
                        bb.Transform(t);
                        bbox.Union(bb);
                    }
                }
                else if (m_instance_definition is object  && Transforms.Count > 0)
                {
                    // Unions the boxes of the instance definition's member geometry, skipping null
                    // objects and null geometry; if nothing remains, the box stays invalid and no
                    // copies are added.
                    BoundingBox defBBox = BoundingBox.Empty;
                    RhinoObject[] defObjs = m_instance_definition.GetObjects();
                    if (defObjs is object)
                    {
                        foreach (RhinoObject obj in defObjs)
                        {
                            GeometryBase geom = obj?.Geometry;
                            if (geom is object)
                                defBBox.Union(geom.GetBoundingBox(true));
                        }
                    }
                    if (defBBox.IsValid)
                    {
                        foreach (Transform t in Transforms)
                        {
                            BoundingBox bb = defBBox;
                            bb.Transform(t);
                            bbox.Union(bb);
                        }
                    }
                }
                else if (m_rhino_objects is object && m_rhino_objects.Length > 0 && Transforms.Count > 0)
                {
                    // Same accumulation for the Rhino objects; one box for the whole set is
                    // transformed, so each copy contributes a single box.
                    BoundingBox objsBBox = BoundingBox.Empty;
                    foreach (RhinoObject obj in m_rhino_objects)
                    {
                        GeometryBase geom = obj?.Geometry;
                        if (geom is object)
                            objsBBox.Union(geom.GetBoundingBox(true));
                    }
                    if (objsBBox.IsValid)
                    {
                        foreach (Transform t in          Transforms)
                        {
                            BoundingBox bb = objsBBox;
                            bb.Transform(t);
                            bbox.Union(bb);
                        }
                    }
                }

                // -- Alternate sets --
                if (m_additional_transform_sets.Count > 0)
                {
                    BoundingBox baseBBox = SourceBaseBoundingBox();
                    if (baseBBox.IsValid)
                    {
                        foreach (List<Transform> altSet in m_additional_transform_sets)
                        {
                            foreach (Transform tf in altSet)
                            {
                                BoundingBox bb = baseBBox;
                                bb.Transform(tf);
                                bbox.Union(bb);
                            }
                        }
                    }
                }


                // -- Inflate and union --
                if (bbox.IsValid)
                {
                    // Tolerance falls back to SMinValue when there is no document and is floored
                    // at 1e-6. The margin is ten tolerances plus half a percent of the diagonal:
                    // with tolerance 0.001 and diagonal 200, the box grows by 0.01 + 1.0 = 1.01.
                    double tol = Math.Max(m_doc?.ModelAbsoluteTolerance ?? SMinValue, 1e-6);
                    double diag = bbox.Diagonal.Length;
                    double inflateBy = (tol * 10.0) + Math.Max(diag * 0.005, 0.0);
                    bbox.Inflate(inflateBy);
                    e.IncludeBoundingBox(bbox);
                }
            }

            // ---- Shaded drawing helpers ----
            private void DrawSetShaded(DrawEventArgs e, List<Transform> transforms, List<Mesh> meshes)
            {
                if (transforms == null || transforms.Count == 0) return;
                Mesh meshedPreview = PreviewObject;
                if (meshedPreview is null || meshedPreview.IsValid == false)
                {
                    // Using display list for instance geometry (shows up in parent detail views).
                    if (m_instance_definition is object)
                    {
                        foreach (var t in transforms)
                        {
                            // Transform multiplication applies the right operand first, so
                            // m_source_xform places the definition before t moves it into its
                            // array position.
                            Transform fullXform = t * m_source_xform;
                            // Edges and isocurves are switched off on the pipeline before every
                            // instance draw, so the copies appear as plain shaded surfaces.
                            e.Display.DisplayPipelineAttributes.ShowSurfaceEdges = false;
                            e.Display.DisplayPipelineAttributes.ShowMeshEdges = false;
                            e.Display.DisplayPipelineAttributes.ShowIsoCurves = false;
                            e.Display.DrawInstanceDefinitionShaded(m_instance_definition, m_preview_material, fullXform);
                        }
                    }
                }

                // Reads PreviewObject again rather than meshedPreview; both come from the same
                // property, so the meshes are drawn only when the instance branch above was
                // skipped.
                if (meshes != null && meshes.Count > 0 && PreviewObject is object && PreviewObject.IsValid)
                {
                    foreach (var m in meshes)
                        e.Display.DrawMeshShaded(m, m_preview_material);
                }
            }

            /// <summary>
            /// Draws an additional set without precomputed meshes. The single preview mesh is
            /// pushed through each transform as a model transform, with an instance-definition
            /// fallback built the same way as in DrawSetShaded.
            /// </summary>
            private void DrawGhostShaded(DrawEventArgs e, List<Transform> transforms)
            {
                if (transforms == null || transforms.Count == 0) return;
                {
                    Mesh meshedPreview = PreviewObject;
                    if (meshedPreview is object && meshedPreview.IsValid)
                    {
                        foreach (var t in transforms)
                        {
                            // Push and pop must stay paired; an unpopped transform would move
                            // everything the pipeline draws afterwards.
                            e.Display.PushModelTransform(t);
                            e.Display.DrawMeshShaded(PreviewObject, m_preview_material);
                            e.Display.PopModelTransform();
                        }
                    }
                    else if (m_instance_definition is object)
                    {
                        foreach (var t in transforms)
                        {
                            Transform fullXform = t * m_source_xform;
                            e.Display.DisplayPipelineAttributes.ShowSurfaceEdges = false;
                            e.Display.DisplayPipelineAttributes.ShowMeshEdges = false;
                            e.Display.DisplayPipelineAttributes.ShowIsoCurves = false;
                            e.Display.DrawInstanceDefinitionShaded(m_instance_definition, m_preview_material, fullXform);
                        }
                    }
                }
            }

            /// <summary>
            /// Shaded copies are drawn after Rhino's own objects, the main set first and then each
            /// additional set in list order.
            /// </summary>
            protected override void PostDrawObjects(DrawEventArgs e)
            {
                base.PostDrawObjects(e);
                // Main transform set
                DrawSetShaded(e, Transforms, m_transformed_meshes);
                // extra radial sets
                foreach (List<Transform> altTransforms in m_additional_transform_sets)
                    DrawGhostShaded(e, altTransforms);
            }



            // ---- Overlay (non-meshable objects) helpers ----
            private void DrawSetOverlay(DrawEventArgs e, List<Transform> transforms)
            {
                // Draws copies of objects that give no shaded mesh, such as curves and points,
                // which the shaded passes cannot show. It returns at once unless
                // PreviewContainsNonMeshingObjects is set.
                if (transforms == null || transforms.Count == 0 || !PreviewContainsNonMeshingObjects) return;
                // Curve objects: use CurveObjectsForOverlay when valid; otherwise fallback to RhinoObjects CurveObjectsForOverlay.
                if (m_curve_objects is object && m_curve_objects.Length > 0)
                {
                    foreach (var t in transforms)
                    {
                        Transform fullXform = t * m_source_xform;
                        foreach (var obj in m_curve_objects)
                        {
                            // DrawObject takes the full placement transform, so the source object
                            // is not modified; point objects also get a DrawPoint call.
                            if (obj is object) e.Display.DrawObject(obj, fullXform);
                            if (obj is object && obj.ObjectType == ObjectType.Point)
                            {
                                Rhino.Geometry.Point pt = obj.Geometry as Rhino.Geometry.Point;
                                if (pt is object) e.Display.DrawPoint(pt.Location);
                            }

                        }
                    }
                }
                //not sure if anything actually goes through these calls
                else if (m_rhino_objects is object)
                {
                    // This branch applies only t, without m_source_xform, and draws only objects
                    // that cannot be meshed at all.
                    foreach (var t in transforms)
                        foreach (var obj in m_rhino_objects)
                            if (obj is object && !obj.IsMeshable(MeshType.Any))
                                e.Display.DrawObject(obj, t);
                }
            }

            protected override void DrawOverlay(DrawEventArgs e)
            {
                // Overlay order mirrors PostDrawObjects: the main set, then each additional set,
                // before the base class draws.
                DrawSetOverlay(e, Transforms);
                for (int i = 0; i < m_additional_transform_sets.Count; i++)
                    DrawSetOverlay(e, m_additional_transform_sets[i]);
                base.DrawOverlay(e);
            }
        }
        #endregion

        #region drag handles
        /// <summary>
        /// Pairs an optional row label with a callback that sets up one numeric box, such as its
        /// range, precision and binding; GripValuePopup runs the callback right after creating the
        /// box.
        /// </summary>
        private sealed class GripPopupInput
        {
            public GripPopupInput(string label, Action<NumericUpDownWithUnitParsing> configure)
            {
                Label = label;
                Configure = configure;
            }

            public string Label { get; }
            public Action<NumericUpDownWithUnitParsing> Configure { get; }
        }

        /// <summary>
        /// A borderless floating editor shown over a grip. It lays out one numeric box per
        /// GripPopupInput, keeps itself centred on a world point while the owner window moves or
        /// resizes, and closes on Enter or Escape or when focus leaves all of its boxes.
        /// </summary>
        private sealed class GripValuePopup : Eto.Forms.FloatingForm
        {
            private readonly RhinoViewport m_viewport;
            private readonly Point3d m_point;
            private readonly List<NumericUpDownWithUnitParsing> m_inputs = new List<NumericUpDownWithUnitParsing>();

            public GripValuePopup(
                Window owner,
                RhinoViewport viewport,
                Point3d point,
                ArrayCurveAdvancedViewModel vm,
                IReadOnlyList<GripPopupInput> inputs)
            {
                m_viewport = viewport;
                m_point = point;

                Owner = owner;
                // Bindings made through BindDataContext in the configure callbacks resolve against
                // this data context, which is the view model.
                DataContext = vm;//may want to bind in future to make live updated happen
                Resizable = false;
                Maximizable = false;
                Minimizable = false;
                ShowInTaskbar = false;
                Padding = 0;
                WindowStyle = WindowStyle.None;

                var table = new TableLayout() { Spacing = new Size(4, 2), Padding = 2 };

                foreach (var input in inputs)
                {
                    var box = new NumericUpDownWithUnitParsing(true) { WantReturn = true, Width = 90 };
                    input.Configure(box);
                    // Every box gets the same key and focus handlers and is tracked in m_inputs,
                    // which both the focus check and the initial focus rely on.
                    box.KeyDown += OnInputKeyDown;
                    box.LostFocus += OnInputLostFocus;
                    m_inputs.Add(box);

                    // A null or empty label gives a row holding only the box, which is how
                    // PointGrip's single input appears.
                    if (string.IsNullOrEmpty(input.Label))
                    {
                        table.Rows.Add(new TableRow(box));
                    }
                    else
                    {
                        table.Rows.Add(new TableRow(new TableCell(new Label
                        {
                            Text = input.Label,
                            VerticalAlignment = VerticalAlignment.Top
                        }), box));
                    }
                }

                Content = table;

                // The size is taken from the content's preferred size only on Windows; other
                // platforms keep the form's own sizing.
                if (Rhino.Runtime.HostUtils.RunningOnWindows)
                    Size = (Size)Content.GetPreferredSize();
            }


            protected override void OnLoadComplete(EventArgs e)
            {
                base.OnLoadComplete(e);

                // Set the initial location after load completion, since Eto will override it
                // if the location is changed before adding it to a parent
                SetLocation();

                // Move the popup along with the Rhino window
                Owner.LocationChanged += Owner_Moved;
                Owner.SizeChanged += Owner_Moved;

                // Focus goes to the first box so typing can start at once; with no inputs,
                // FirstOrDefault returns null and nothing is focused.
                m_inputs.FirstOrDefault()?.Focus();
            }

            protected override void OnUnLoad(EventArgs e)
            {
                base.OnUnLoad(e);

                // Removes the two handlers added in OnLoadComplete; the two places must change
                // together, or a closed popup would keep following the owner.
                Owner.LocationChanged -= Owner_Moved;
                Owner.SizeChanged -= Owner_Moved;
            }

            private void Owner_Moved(object sender, EventArgs e)
            {
                SetLocation();
            }

            private void OnInputKeyDown(object sender, KeyEventArgs e)
            {
                if (e.Key == Keys.Enter || e.Key == Keys.Escape)
                {
                    // The close is posted rather than done inside the key handler, so the key
                    // event finishes before the form goes away.
                    Application.Instance.AsyncInvoke(CloseSafe);
                }
            }

            private void OnInputLostFocus(object sender, EventArgs e)
            {
                // Deferred until after the focus change, so moving between boxes in this form
                // finds the new box focused and leaves the popup open.
                Application.Instance.AsyncInvoke(() =>
                {
                    // If focus has moved inside the form, keep it open; otherwise close.
                    foreach (var inp in m_inputs)
                        if (inp.HasFocus) return;
                    CloseSafe();
                });
            }

            private void CloseSafe()
            {
                // Enter or Escape and a later focus loss can each queue a close; this guard makes
                // a call after disposal or before loading do nothing.
                if (!IsDisposed && Loaded)
                    Close();
            }

            /// <summary>
            /// Projects the world point to viewport client coordinates and then to the screen, and
            /// centres the form on it. A point landing at screen (600, 400) with a 120 by 40 form
            /// puts the top-left corner at (540, 380). On macOS the location is first divided by
            /// LogicalPixelSize.
            /// </summary>
            private void SetLocation()
            {
                // An invalid point leaves the form wherever it already is.
                if (!m_point.IsValid) return;

                var screenLocation = m_viewport.ClientToScreen(m_viewport.WorldToClient(m_point)).ToEtoScreen(Screen);
                if (Rhino.Runtime.HostUtils.RunningOnOSX)
                    screenLocation /= Screen.LogicalPixelSize;
                Location = (Eto.Drawing.Point)(screenLocation - Size / 2);
            }
        }

        /// <summary>
        /// A round grip that slides along the view model's TargetCurve. Its position is a curve
        /// parameter read and written through the two delegates, so the grip stores no value of its
        /// own.
        /// </summary>
        private class PointGrip : GripUserInterfaceObject
        {
            private string m_label_text;
            private bool m_is_dragging;
            private bool m_is_mouse_over;
            private readonly Func<double> m_get_location;
            private readonly Action<double> m_set_location;
            private readonly ArrayCurveAdvancedViewModel m_vm;
            private readonly bool m_is_end_grip;
            public PointGrip(ArrayCurveAdvancedViewModel vm, System.Drawing.Color color, Func<double> getLocation, Action<double> setLocation) : base(Point3d.Origin)
            {
                m_vm = vm;
                m_get_location = getLocation;
                m_set_location = setLocation;
                GripColor = color;
                GripRadius = 6.0f;
                OnObjectCursorsEnabled = false;
                // The end or start role comes only from this colour test: a red grip is the end
                // grip, and any other colour behaves as the start grip for labels, inset and popup
                // bindings.
                m_is_end_grip = color == System.Drawing.Color.Red;
                var input_curve = m_vm.TargetCurve;
                if (input_curve is object && input_curve.IsValid)
                    Constrain(m_vm.TargetCurve);
                UpdateGripLocation();
            }

            protected override void OnMouseDoubleClick(MouseState mouse)
            {
                // The inputs are rebuilt on each double-click, so the popup follows whether
                // UseSpanPercent is set at that moment.
                m_vm.ShowGripValuePopup(mouse, GripLocation, BuildPopupInputs());
                base.OnMouseDoubleClick(mouse);
            }

            /// <summary>
            /// Returns one unlabeled input whose range, precision and two-way binding depend on the
            /// mode and the grip's role. Percent mode edits StartPercent or EndPercent from 0 to
            /// 100 with no decimals. Length mode edits StartLength or EndLength from 0 to
            /// ActiveCurveLengthMax with two decimals.
            /// </summary>
            private IReadOnlyList<GripPopupInput> BuildPopupInputs()
            {
                // Mode and role are captured now, while ActiveCurveLengthMax is read later, when
                // the popup runs the callback on its box.
                bool percent = m_vm.UseSpanPercent;
                bool end = m_is_end_grip;

                return new[]
                {
                    new GripPopupInput(null, n =>
                    {
                        n.MinValue = 0.0;
                        if (percent)
                        {
                            n.MaxValue = 100.0;
                            n.DecimalPlaces = 0;
                            if (end)
                            {
                                n.BindDataContext(c => c.Value, (ArrayCurveAdvancedViewModel m) => m.EndPercent,
                                    DualBindingMode.TwoWay);
                            }
                            else
                            {
                                n.BindDataContext(c => c.Value, (ArrayCurveAdvancedViewModel m) => m.StartPercent,
                                    DualBindingMode.TwoWay);
                            }
                        }
                        else
                        {
                            n.MaxValue = m_vm.ActiveCurveLengthMax;
                            n.DecimalPlaces = 2;
                            if (end)
                            {
                                n.BindDataContext(c => c.Value, (ArrayCurveAdvancedViewModel m) => m.EndLength,
                                    DualBindingMode.TwoWay);
                            }
                            else
                            {
                                n.BindDataContext(c => c.Value, (ArrayCurveAdvancedViewModel m) => m.StartLength,
                                    DualBindingMode.TwoWay);
                            }

                        }
                    })
                };
            }

            /// <summary>
            /// Composes the three-line hover text: the percent of the curve's parameter domain, the
            /// arc length between the two grips, and the inset length from this grip's end of the
            /// curve. An invalid curve clears the text, which also hides the dot in OnDraw.
            /// </summary>
            private void UpdateLabel()
            {
                var curve = m_vm.TargetCurve;
                if (curve is null || curve.IsValid == false)
                {
                    m_label_text = string.Empty;
                    return;
                }

                double location = m_get_location();
                double domainLength = curve.Domain.Length;

                // 1. Prominent Percentage
                double percent = 0.0;
                // Percent is measured in parameter space, not in arc length: on domain [2, 12], a
                // grip at 4.5 reads 25%. A near-zero domain leaves it at 0.
                if (domainLength > RhinoMath.ZeroTolerance)
                {
                    percent = ((location - curve.Domain.Min) / domainLength) * 100.0;
                }

                // 2. Inset (Distance from source curve to this point)
                double inset = 0.0;
                // Clamped so a location outside the domain cannot produce a reversed interval; at
                // the matching end of the curve the inset stays 0.
                double boundedGripLocation = Math.Max(curve.Domain.Min, Math.Min(curve.Domain.Max, location));
                // The end grip measures from itself to the end of the curve, and the start grip
                // from the start of the curve to itself.
                if (m_is_end_grip)
                {
                    if (boundedGripLocation < curve.Domain.Max)
                        inset = curve.GetLength(new Interval(boundedGripLocation, curve.Domain.Max));
                }
                else
                {
                    if (boundedGripLocation > curve.Domain.Min)
                        inset = curve.GetLength(new Interval(curve.Domain.Min, boundedGripLocation));
                }

                // 3. Range of Motion Closed Interval [start Survey Location, End Survey Location]
                double startParam = m_vm.StartLocation;
                double endParam = m_vm.EndLocation;


                // This grip's live parameter replaces its stored one, so during a drag the range
                // follows the cursor. Min and max then order the pair, so the grips may cross: a
                // start at 8 and an end dragged to 3 measure the length over [3, 8].
                if (m_is_end_grip) endParam = location;
                else startParam = location;

                double minParam = Math.Min(startParam, endParam);
                double maxParam = Math.Max(startParam, endParam);

                // Ensure they stay within domain bounds for accurate length
                minParam = Math.Max(curve.Domain.Min, Math.Min(curve.Domain.Max, minParam));
                maxParam = Math.Max(curve.Domain.Min, Math.Min(curve.Domain.Max, maxParam));

                double rangeDist = 0.0;
                if (maxParam > minParam + RhinoMath.ZeroTolerance)
                {
                    rangeDist = curve.GetLength(new Interval(minParam, maxParam));
                }

                // Units follow the page unit system when page space is active, and the model unit
                // system otherwise.
                string unit = Localization.UnitSystemName(m_vm.Document.ActiveSpace == ActiveSpace.PageSpace ? m_vm.Document.PageUnitSystem : m_vm.Document.ModelUnitSystem, false, false, true);

                // Invariant culture keeps the decimal separator fixed whatever the user's locale;
                // percent is rounded to one decimal and lengths to two.
                var percentText = Math.Round(percent, 1).ToString(CultureInfo.InvariantCulture);
                var rangeText = Math.Round(rangeDist, 2).ToString(CultureInfo.InvariantCulture);
                var insetText = Math.Round(inset, 2).ToString(CultureInfo.InvariantCulture);

                // --- Organized Output ---
                var startLabel = Localization.LocalizeString("Start:", 3365);
                var endLabel = Localization.LocalizeString("End:", 3369);

                var lbl_1 = $"{(m_is_end_grip ? endLabel : startLabel)} {percentText}%";
                var lbl_2 = string.Format(Localization.LocalizeString("Range: {1} {2}", 3370), percentText, rangeText, unit);
                var lbl_3 = string.Format(Localization.LocalizeString("Inset: {0} {1}", 596), insetText, unit);


                m_label_text = $"{lbl_1}\n{lbl_2}\n{lbl_3}";
            }

            /// <summary>
            /// Re-applies the constraint to whatever TargetCurve currently is, then places the grip
            /// at the stored parameter and refreshes the label. Without a valid curve the grip is
            /// placed at the origin.
            /// </summary>
            private void UpdateGripLocation()
            {
                var curve = m_vm.TargetCurve;
                if (curve is null || curve.IsValid == false)
                {
                    GripLocation = Point3d.Origin;
                    return;
                }
                Constrain(curve);
                var location = m_get_location();
                var pt = curve.PointAt(location);

                GripLocation = pt;
                UpdateLabel();
            }

            /// <summary>
            /// Projects the cursor onto the curve, optionally snaps it, and writes the parameter to
            /// the view model. It then places the grip at the parameter read back through the
            /// getter, so the grip shows the value the view model kept rather than the raw cursor.
            /// If ClosestPoint fails, the raw location is passed on.
            /// </summary>
            protected override void OnDrag(Point3d newLocation, MouseState mouse)
            {
                if (m_is_dragging == false)
                    m_is_dragging = true;
                var curve = m_vm.TargetCurve;
                if (curve is null || curve.IsValid == false)
                {
                    base.OnDrag(newLocation, mouse);
                    return;
                }

                // 1. Find closest parameter on curve
                var bValid = curve.ClosestPoint(newLocation, out var t);

                if (bValid)
                {
                    if ((Keyboard.Modifiers & Keys.Shift) != 0)
                    {
                        double totalLength = curve.GetLength();
                        if (totalLength > RhinoMath.ZeroTolerance)
                        {
                            // Measure current point's distance along the curve, then snap it to
                            // the sub-ested grid. Snap both the label distance and the parameter
                            // t that LengthParameter produces, so the grip visibly lands on the
                            // same point the label reports - otherwise the grip's rendered
                            // position (driven by t) drifts off the rounded value (source of 21694).
                            double curT = Math.Max(curve.Domain.Min, Math.Min(curve.Domain.Max, t));
                            double currentDist = curve.GetLength(new Interval(curve.Domain.Min, curT));

                            // Snaps arc length to steps of 0.1: 3.27 becomes round(32.7) × 0.1 =
                            // 3.3. The result is clamped to [0, total length] before
                            // LengthParameter converts it back to a parameter; if that conversion
                            // fails, the unsnapped t is kept.
                            double distance = Math.Round(currentDist / 0.1) * 0.1;

                            if (distance < 0.0) distance = 0.0;
                            if (distance > totalLength) distance = totalLength;

                            if (curve.LengthParameter(distance, out var t_quantized))
                            {
                                t = t_quantized;
                            }
                        }
                    }

                    m_set_location(t);
                    var projected = curve.PointAt(m_get_location());
                    GripLocation = projected;
                    UpdateLabel();

                    m_vm.Document.TimeoutActiveGet();
                    base.OnDrag(projected, mouse);
                }
                else
                {
                    base.OnDrag(newLocation, mouse);
                }
            }
            protected override void OnMouseUp(MouseState mouse)
            {
                // Ending a drag re-reads the hover state, returns the grip to the stored parameter
                // and redraws, so the dot hides or stays according to where the mouse now is.
                m_is_dragging = false;
                m_is_mouse_over = base.IsMouseOver(mouse);
                UpdateGripLocation();
                m_vm.Document.Views.Redraw();
                base.OnMouseUp(mouse);
            }

            protected override bool IsMouseOver(MouseState mouse)
            {
                // Redraws only when the hover state changes, not on every mouse move; entering
                // refreshes the label so it is current before the dot appears.
                bool is_mouse_over = base.IsMouseOver(mouse);
                if (is_mouse_over != m_is_mouse_over)
                {
                    m_is_mouse_over = is_mouse_over;
                    if (m_is_mouse_over)
                    {
                        UpdateLabel();
                    }
                    m_vm.Document.Views.Redraw();
                }
                return is_mouse_over;
            }

            protected override void OnDraw(DrawEventArgs args)
            {
                base.OnDraw(args);

                // The dot shows only while dragging or hovering, and only when the label is not
                // empty.
                if ((m_is_dragging || m_is_mouse_over) && string.IsNullOrEmpty(m_label_text) == false)
                {
                    // Calculate screen offset to prevent the dot from covering the grip
                    var anchorWorld = GripLocation; // HUD anchor must match drag anchor

                    // 2. "cm-behind" world position (down-left in screen space)
                    var vp = args.Display.Viewport;
                    const double offsetCm = 80.0;
                    // The scale is in pixels per world unit at the anchor, so dividing turns the
                    // constant into world units. At 4 pixels per unit, the anchor moves 20 units
                    // against the camera's X axis and 20 along its Y axis, keeping the same screen
                    // offset at any zoom. If no scale is available, the dot sits on the grip.
                    if (vp.GetWorldToScreenScale(anchorWorld, out double scale) && scale > 0)
                    {
                        double offset = (offsetCm / scale);
                        anchorWorld -= vp.CameraX * offset;
                        anchorWorld += vp.CameraY * offset;
                    }
                    var backgroundColor = System.Drawing.Color.FromArgb(50, 50, 50);
                    args.Display.DrawDot(anchorWorld, m_label_text, backgroundColor, System.Drawing.Color.White);
                }
            }
        }

        private partial class AxisSizeGrip : DirectionGripUserInterfaceObject
        {
            private Rhino.Geometry.Point3d m_draw_anchor; // screen-space anchor for the HUD — set at press, frozen during drag
            private Point3d m_drag_anchor_center;
            private Vector3d m_drag_axis;
            private Transform m_drag_transform;

            private bool m_is_dragging;
            private bool m_is_mouse_over;
            private readonly Func<double> m_get_size;
            private readonly Func<Transform> m_get_transform;
            private const double MinHalfWidth = 0.05;
            private readonly bool m_is_end_grip;
            private readonly Action<double> m_set_size;
            private readonly ArrayCurveAdvancedViewModel m_vm;
            private readonly AxisDirection m_axis_dir;
            private Vector3d m_width_axis;
            private double m_start_proj;
            private double m_start_len;
            private double m_drag_ratio;
            private int m_driver_axis_index = 1;
            private Line m_drag_axis_line;
            private double m_drag_offset;
            private bool m_latched_seg = false;
            private readonly double m_shift_increment = 0.1;
            private int m_latched_seg_index = -1;            // -1 = not latched
            private Transform m_latched_seg_transform = Transform.Identity;  // screen→segment space
            private double m_latched_seg_t = double.NaN;                   // drag parameter on line

            /// <summary>
            /// A one-way cone-arrow grip whose value is read and written through getSize and
            /// setSize, with getTransform and axisDir stored for later use. Unlike PointGrip, its
            /// popup inputs are built once here and reused on every double-click.
            /// </summary>
            public AxisSizeGrip(ArrayCurveAdvancedViewModel vm, bool isEndGrip, System.Drawing.Color color,
                Func<double> getSize, Action<double> setSize, Func<Transform> getTransform, AxisDirection axisDir)
                : base(Point3d.Origin, Vector3d.YAxis)
            {
                ArrowShape = GripUserInterfaceObjectShape.Cone;
                ArrowRadius = 4f;
                GripRadius = 2.0f;
                OneWay = true;
                GripColor = color;
                GripFillColor = color;
                m_vm = vm;
                m_get_size = getSize;
                m_set_size = setSize;
                m_get_transform = getTransform;
                m_is_end_grip = isEndGrip;
                m_axis_dir = axisDir;

                PopupInputs = BuildPopupInputs();
                UpdateGripLocation();
            }

            public IReadOnlyList<GripPopupInput> PopupInputs { get; }

            protected override void OnMouseDoubleClick(MouseState mouse)
            {
                m_vm.ShowGripValuePopup(mouse, GripLocation, PopupInputs);
                base.OnMouseDoubleClick(mouse);
            }
            /// <summary>
            /// Wraps a binding callback with shared settings, a minimum of 0.00001 and three
            /// decimals. These are applied before bind runs, so the callback can still override
            /// them.
            /// </summary>
            private static GripPopupInput SizeInput(string label, Action<NumericUpDownWithUnitParsing> bind)
            {
                return new GripPopupInput(label, n =>
                {
                    n.MinValue = .00001;
                    n.DecimalPlaces = 3;
                    bind(n);
                });
            }
        }
        #endregion
    }
}
