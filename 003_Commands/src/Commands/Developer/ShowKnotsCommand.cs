/*
 * Provides a hidden developer command that overlays the knot structure of chosen curves and
 * surfaces in the Rhino viewports, driven by a small floating settings window. RunCommand keeps
 * one conduit and one dialog per open document in a static map. The dialog owns the sets of
 * tracked object ids and pushes them, with the checkbox flags, into the conduit through
 * UpdateConduit, then redraws the views. Each frame the conduit draws surface knot isocurves in
 * PostDrawObjects and collects multiplicity labels, then draws curve knot markers and those labels
 * in DrawOverlay. Document events recorded during edits are reconciled on the next idle tick, so
 * tracked objects survive moves and drop out on real deletes.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Runtime.CompilerServices;
using Eto.Drawing;
using Eto.Forms;
using Rhino;
using Rhino.Display;
using Rhino.DocObjects;
using Rhino.Geometry;
using Rhino.Input.Custom;
using Rhino.Resources;
using Rhino.UI;
using Rhino.UI.Controls;
using Rhino.UI.Internal.TabPanels.Controls;
using static Rhino.UI.Localization;
using Color = System.Drawing.Color;
using Command = Rhino.Commands.Command;
using Control = Eto.Forms.Control;
using Panel = Eto.Forms.Panel;

namespace Commands.Commands.Developer
{
    [Rhino.Commands.CommandStyle(Rhino.Commands.Style.Hidden)]
    public class ShowKnotsCommand : Command
    {
        // One dialog and conduit per document runtime serial number.
        private static readonly Dictionary<uint, PerDocState> _stateByDocId = new();

        /// <summary>
        /// Holds the pair for one document; both fields are null until the first run creates them
        /// and are set back to null when the dialog closes.
        /// </summary>
        private sealed class PerDocState
        {
            public KnotsDisplayConduit Conduit;
            public KnotsDisplayDialog Dialog;
        }

        public override string EnglishName => "TestShowKnots";

        protected override Rhino.Commands.Result RunCommand(RhinoDoc doc, Rhino.Commands.RunMode mode)
        {
            // RuntimeSerialNumber tells apart documents open in the same session, so two open
            // documents get separate entries and separate windows.
            var docId = doc.RuntimeSerialNumber;

            if (!_stateByDocId.TryGetValue(docId, out var state))
            {
                state = new PerDocState();
                _stateByDocId[docId] = state;
            }

            // If one exists for this document, just bring it to front.
            if (state.Dialog != null)
            {
                // Reuse path: the window already exists, so its saved position is reapplied and it
                // is shown again instead of building a second dialog and conduit.
                state.Dialog.RestorePosition();
                state.Dialog.Show(doc);
                state.Dialog.BringToFront();

                // Auto-populate with existing selection
                state.Dialog.AddObjects();

                // Deselect for easy clicking on Rhinoviewport
                doc.Objects.UnselectAll();
                // AddObjects runs an interactive GetObject before this point, so the command
                // returns only after the user finishes or cancels that pick; a cancelled pick
                // still returns Success here.
                return Rhino.Commands.Result.Success;
            }

            // We don't have one opened, create brand new for this doc.
            state.Conduit = new KnotsDisplayConduit(doc);
            // The conduit is enabled before the dialog exists; the dialog's toggle is created with
            // IsOn = true to match.
            state.Conduit.Enabled = true;
            state.Dialog = new KnotsDisplayDialog(doc, state.Conduit);
            // Position is saved on Closing, while the window still exists, rather than in Closed.
            state.Dialog.Closing += (sender, e) => { state.Dialog?.SavePosition(); };
            // Teardown disables drawing, drops both references and removes the map entry, so the
            // next run takes the creation path again; the redraw clears the overlay from the
            // viewports.
            state.Dialog.Closed += (sender, e) =>
            {
                if (state.Conduit != null)
                {
                    state.Conduit.Enabled = false;
                    state.Conduit = null;
                }

                state.Dialog = null;
                _stateByDocId.Remove(docId);
                doc.Views.Redraw();
            };

            // Same show sequence as the reuse branch, but here the dialog constructor has already
            // seeded its id sets from the current selection before AddObjects prompts for more.
            state.Dialog.RestorePosition();
            state.Dialog.Show(doc);

            // Auto-populate with existing selection
            state.Dialog.AddObjects();

            // Deselect for easy clicking on Rhinoviewport
            doc.Objects.UnselectAll();

            return Rhino.Commands.Result.Success;
        }

        /// <summary>
        /// Draws knot geometry for the ids it was last given; objects are looked up in the document
        /// at draw time, so moved or edited objects are drawn in their current shape.
        /// </summary>
        private class KnotsDisplayConduit : DisplayConduit
        {
            private readonly RhinoDoc _doc;
            /// <summary>
            /// Replaced wholesale by SetObjectIds with copies of the dialog's sets, so later edits
            /// to the dialog's sets have no effect here until UpdateConduit runs again.
            /// </summary>
            private HashSet<System.Guid> _curveIds = new HashSet<System.Guid>();
            private HashSet<System.Guid> _surfaceIds = new HashSet<System.Guid>();
            private bool _showAllIsocurves;

            /// <summary>
            /// Each style setter redraws only when the value actually changes, so assigning the
            /// same color again does not trigger a redraw.
            /// </summary>
            public Color UColor
            {
                get => _uColor;
                set
                {
                    if (_uColor != value)
                    {
                        _uColor = value;
                        _doc.Views.Redraw();
                    }
                }
            }

            public Color VColor
            {
                get => _vColor;
                set
                {
                    if (_vColor != value)
                    {
                        _vColor = value;
                        _doc.Views.Redraw();
                    }
                }
            }

            public int CurveWidth
            {
                get => _curveWidth;
                set
                {
                    if (_curveWidth != value)
                    {
                        _curveWidth = value;
                        _doc.Views.Redraw();
                    }
                }
            }

            /// <summary>
            /// These initial values are overwritten by the constructor from the persisted settings;
            /// the same ARGB defaults also appear in the constructor and in the dialog's
            /// ResetToDefaults and need to stay in step.
            /// </summary>
            private Color _uColor = Color.FromArgb(255, 150, 75, 75);
            private Color _vColor = Color.FromArgb(255, 75, 150, 75);
            private int _curveWidth = 2;
            private bool _showKnotMultiplicity;

            /// <summary>
            /// These setters do not redraw; callers such as UpdateConduit and ResetToDefaults
            /// redraw afterwards.
            /// </summary>
            public void SetShowAllIsocurves(bool value) => _showAllIsocurves = value;
            public void SetShowMultiplicity(bool value) => _showKnotMultiplicity = value;

            /// <summary>
            /// Filled during PostDrawObjects and read during DrawOverlay of the same frame, which
            /// is why it is a field rather than a local.
            /// </summary>
            private readonly List<KnotIsoLabel> _isoMultiplicityLabels = new List<KnotIsoLabel>();

            /// <summary>
            /// One pending multiplicity dot: the midpoint of an isocurve and the multiplicity of
            /// the knot it was drawn at.
            /// </summary>
            private readonly struct KnotIsoLabel
            {
                public readonly Point3d Position;
                public readonly int Multiplicity;
                public KnotIsoLabel(Point3d position, int multiplicity)
                {
                    Position = position;
                    Multiplicity = multiplicity;
                }
            }

            /// <summary>
            /// Reads the colors as packed ARGB integers and the width from the same keys the dialog
            /// writes, so choices from an earlier session take effect as soon as the conduit is
            /// built.
            /// </summary>
            public KnotsDisplayConduit(RhinoDoc doc)
            {
                _doc = doc;

                // Load persisted settings (default values if not found)
                var uColorArgb = RhinoAppSettings.GetInteger("KnotsDisplay_UColor", Color.FromArgb(255, 150, 75, 75).ToArgb());
                var vColorArgb = RhinoAppSettings.GetInteger("KnotsDisplay_VColor", Color.FromArgb(255, 75, 150, 75).ToArgb());

                // FromArgb(int) unpacks all four channels; the default U color is stored as the
                // signed int -6927541 (0xFF964B4B) and comes back as A=255, R=150, G=75, B=75.
                var uColorValue = Color.FromArgb(uColorArgb);
                var vColorValue = Color.FromArgb(vColorArgb);

                _uColor = uColorValue;
                _vColor = vColorValue;
                _curveWidth = RhinoAppSettings.GetInteger("KnotsDisplay_CurveWidth", 2);
            }

            /// <summary>
            /// Copies both sets so the conduit holds its own snapshot; the dialog can keep changing
            /// its sets from event handlers without altering what is drawn until the next call.
            /// </summary>
            public void SetObjectIds(HashSet<System.Guid> curveIds, HashSet<System.Guid> surfaceIds)
            {
                _curveIds = new HashSet<System.Guid>(curveIds);
                _surfaceIds = new HashSet<System.Guid>(surfaceIds);
            }

            protected override void PostDrawObjects(DrawEventArgs e)
            {
                // An enabled conduit runs for every view, but this one draws only for the document
                // it was built for, and only while that document is the active one.
                if (_doc.RuntimeSerialNumber != RhinoDoc.ActiveDoc.RuntimeSerialNumber)
                {
                    return;
                }

                // Cleared at the start of each frame so labels from the previous frame, or from
                // objects no longer tracked, do not pile up.
                _isoMultiplicityLabels.Clear();

                // Bias the isocurves so they don't fight the surface at the same depth.
                // Without shading, depth testing is disabled while drawing.
                var shadingEnabled = e.Display.DisplayPipelineAttributes?.ShadingEnabled ?? true;
                // The previous bias mode is captured so the finally block can put it back and
                // later drawing sees the pipeline as it was.
                var prevZBias = e.Display.ZBiasMode;
                e.Display.ZBiasMode = ZBiasMode.Custom;
                // The disable here is paired with the re-enable in finally, so both tests must use
                // the same shadingEnabled value.
                if (!shadingEnabled)
                {
                    e.Display.EnableDepthTesting(false);
                }

                // The try/finally restores the pipeline state even if drawing a face throws.
                try
                {
                    DrawIsocurves(e);
                }
                finally
                {
                    if (!shadingEnabled)
                    {
                        e.Display.EnableDepthTesting(true);
                    }
                    e.Display.ZBiasMode = prevZBias;
                }
            }

            /// <summary>
            /// For each tracked surface id, turns the object into a Brep (a bare Surface is wrapped
            /// with ToBrep), then for every face converts its untrimmed underlying surface to NURBS
            /// to read the knot vectors and draws one isocurve per knot in each direction.
            /// </summary>
            private void DrawIsocurves(DrawEventArgs e)
            {
                foreach (System.Guid surfaceId in _surfaceIds)
                {
                    RhinoObject rhinoObj = _doc.Objects.FindId(surfaceId);
                    // Ids that no longer resolve and hidden objects are skipped without being
                    // dropped, so they draw again once they resolve or become visible.
                    if (rhinoObj != null && rhinoObj.Visible)
                    {
                        Brep brepGeometry = rhinoObj.Geometry as Brep ??
                            (rhinoObj.Geometry as Surface)?.ToBrep();
                        if (brepGeometry != null &&
                            brepGeometry.Faces.Count > 0)
                        {
                            // Draw the knots on every face.
                            foreach (var face in brepGeometry.Faces)
                            {
                                var underlying = face.UnderlyingSurface();
                                NurbsSurface nurbsSurface = underlying?.ToNurbsSurface();
                                // A face whose underlying surface cannot become NURBS contributes
                                // nothing.
                                if (nurbsSurface == null) continue;

                                // Full-surface mode draws isocurves across the whole untrimmed
                                // NURBS surface; the else branch clips them to the face with
                                // TrimAwareIsoCurve, which can return several pieces per knot.
                                if (_showAllIsocurves)
                                {
                                    // Knot vectors are nondecreasing, so knots before the V domain
                                    // are skipped with continue and the first knot past its end
                                    // stops the loop with break. Example: knots -2,-1,0,1,2,3,4
                                    // with domain [0,2] skip -2 and -1, draw at 0, 1 and 2, and
                                    // stop at 3.
                                    for (int iV = 0; iV < nurbsSurface.KnotsV.Count; iV++)
                                    {
                                        double knotV = nurbsSurface.KnotsV[iV];
                                        if (nurbsSurface.Domain(1).Min > knotV)
                                        {
                                            continue;
                                        }
                                        if (knotV > nurbsSurface.Domain(1).Max)
                                        {
                                            break;
                                        }

                                        // KnotMultiplicity counts how many entries share this knot
                                        // value; only values above 1 are labelled, and only when
                                        // the multiplicity option is on.
                                        int multiplicity = nurbsSurface.KnotsV.KnotMultiplicity(iV);
                                        // Direction 0 holds the second parameter fixed at knotV,
                                        // so this curve runs along U and is drawn in the U color;
                                        // the U loop below uses direction 1 and the V color.
                                        Curve drawCurve = nurbsSurface.IsoCurve(0, knotV);
                                        if (drawCurve != null)
                                        {
                                            // Label anchor: midpoint of the iso-curve.
                                            Point3d labelAnchor = drawCurve.PointAtMid;
                                            // Drawn in PostDrawObjects with the custom z-bias set
                                            // above, so the curve is depth tested against the
                                            // scene when depth testing is on.
                                            e.Display.DrawCurve(drawCurve, UColor, CurveWidth);
                                            // Labels are only queued here, to be emitted by
                                            // DrawOverlay of this same frame.
                                            if (multiplicity > 1 && _showKnotMultiplicity)
                                            {
                                                _isoMultiplicityLabels.Add(new KnotIsoLabel(labelAnchor, multiplicity));
                                            }
                                        }
                                    }

                                    // Mirror of the V loop for the U knot vector, filtered against
                                    // the first (U) domain.
                                    for (int iU = 0; iU < nurbsSurface.KnotsU.Count; iU++)
                                    {
                                        double knotU = nurbsSurface.KnotsU[iU];
                                        if (nurbsSurface.Domain(0).Min > knotU)
                                        {
                                            continue;
                                        }
                                        if (knotU > nurbsSurface.Domain(0).Max)
                                        {
                                            break;
                                        }

                                        int multiplicity = nurbsSurface.KnotsU.KnotMultiplicity(iU);
                                        Curve drawCurve = nurbsSurface.IsoCurve(1, knotU);
                                        if (drawCurve != null)
                                        {
                                            Point3d labelAnchor = drawCurve.PointAtMid;
                                            e.Display.DrawCurve(drawCurve, VColor, CurveWidth);
                                            if (multiplicity > 1 && _showKnotMultiplicity)
                                            {
                                                _isoMultiplicityLabels.Add(new KnotIsoLabel(labelAnchor, multiplicity));
                                            }
                                        }
                                    }
                                }
                                else
                                {
                                    // Trimmed mode: same domain filtering as above, but the curve
                                    // geometry comes from the face, so trimmed-away regions of the
                                    // surface are left out.
                                    for (int iV = 0; iV < nurbsSurface.KnotsV.Count; iV++)
                                    {
                                        double knotV = nurbsSurface.KnotsV[iV];
                                        if (nurbsSurface.Domain(1).Min > knotV)
                                        {
                                            continue;
                                        }
                                        if (knotV > nurbsSurface.Domain(1).Max)
                                        {
                                            break;
                                        }

                                        int multiplicity = nurbsSurface.KnotsV.KnotMultiplicity(iV);
                                        // A null or empty result draws nothing and queues no label
                                        // for this knot.
                                        Curve[] drawCurves = face.TrimAwareIsoCurve(0, knotV);
                                        if (drawCurves != null)
                                        {
                                            foreach (Curve drawCurve in drawCurves)
                                            {
                                                // Each trimmed piece gets its own label at its own
                                                // midpoint, so a knot line split into several pieces
                                                // shows its multiplicity once per piece.
                                                Point3d labelAnchor = drawCurve.PointAtMid;
                                                e.Display.DrawCurve(drawCurve, UColor, CurveWidth);
                                                if (multiplicity > 1 && _showKnotMultiplicity)
                                                {
                                                    _isoMultiplicityLabels.Add(new KnotIsoLabel(labelAnchor, multiplicity));
                                                }
                                            }
                                        }
                                    }

                                    // Mirror of the trimmed V loop for U knots.
                                    for (int iU = 0; iU < nurbsSurface.KnotsU.Count; iU++)
                                    {
                                        double knotU = nurbsSurface.KnotsU[iU];
                                        if (nurbsSurface.Domain(0).Min > knotU)
                                        {
                                            continue;
                                        }
                                        if (knotU > nurbsSurface.Domain(0).Max)
                                        {
                                            break;
                                        }

                                        int multiplicity = nurbsSurface.KnotsU.KnotMultiplicity(iU);
                                        Curve[] drawCurves = face.TrimAwareIsoCurve(1, knotU);
                                        if (drawCurves != null)
                                        {
                                            foreach (Curve drawCurve in drawCurves)
                                            {
                                                Point3d labelAnchor = drawCurve.PointAtMid;
                                                e.Display.DrawCurve(drawCurve, VColor, CurveWidth);
                                                if (multiplicity > 1 && _showKnotMultiplicity)
                                                {
                                                    _isoMultiplicityLabels.Add(new KnotIsoLabel(labelAnchor, multiplicity));
                                                }
                                            }
                                        }
                                    }
                                }
                            }
                        }
                    }
                }
            }

            /// <summary>
            /// Draws curve knots as X markers in the overlay pass, then the multiplicity dots
            /// queued by PostDrawObjects.
            /// </summary>
            protected override void DrawOverlay(DrawEventArgs e)
            {
                if (_doc.RuntimeSerialNumber != RhinoDoc.ActiveDoc.RuntimeSerialNumber)
                {
                    return;
                }

                // Curve knots are handled here rather than in PostDrawObjects, so the markers get
                // the same on-top treatment as the labels.
                foreach (System.Guid curveId in _curveIds)
                {
                    RhinoObject rhinoObj = _doc.Objects.FindId(curveId);
                    if (rhinoObj != null && rhinoObj.Visible)
                    {
                        // ToNurbsCurve() can return null; skip such curves.
                        NurbsCurve nurbsCurve = (rhinoObj.Geometry as Curve)?.ToNurbsCurve();
                        if (nurbsCurve != null)
                        {
                            // Skip knots outside the parameter domain.
                            var domain = nurbsCurve.Domain;
                            // Each knot inside the domain gets an X marker of size 5 in the U
                            // color, placed with PointAt at the knot value. Example: a clamped
                            // cubic with knots 0,0,0,1,2,2,2 has domain [0,2], so all seven
                            // indices pass, putting three markers at parameter 0, one at 1 and
                            // three at 2.
                            for (int i = 0; i < nurbsCurve.Knots.Count; i++)
                            {
                                double knot = nurbsCurve.Knots[i];
                                if (knot < domain.Min || knot > domain.Max)
                                {
                                    continue;
                                }
                                e.Display.DrawPoint(nurbsCurve.PointAt(knot), PointStyle.X, 5, UColor);
                                // The multiplicity dot is shown only when it exceeds 1, so a
                                // simple knot shows just the X.
                                if (_showKnotMultiplicity && nurbsCurve.Knots.KnotMultiplicity(i) > 1)
                                {
                                    e.Display.DrawDot(nurbsCurve.PointAt(knot), nurbsCurve.Knots.KnotMultiplicity(i).ToString());
                                }
                            }
                        }
                    }
                }

                // Multiplicity labels drawn after scene geometry so they sit on top.
                foreach (var lbl in _isoMultiplicityLabels)
                {
                    e.Display.DrawDot(lbl.Position, lbl.Multiplicity.ToString());
                }
            }
        }

        /// <summary>
        /// Floating, non-resizable window that owns the tracked id sets and the display options;
        /// each change reaches the conduit through UpdateConduit or a conduit setter, followed by a
        /// redraw.
        /// </summary>
        private class KnotsDisplayDialog : Form, INotifyPropertyChanged
        {
            private readonly RhinoDoc _doc;
            private readonly KnotsDisplayConduit _conduit;

            private CheckBox _showAllIsocurvesCheckBox;
            private CheckBox _showKnotMultiplicityCheckbox;
            /// <summary>
            /// Checked is a nullable bool in Eto, so a null state or a missing checkbox reads as
            /// false.
            /// </summary>
            private bool ShowAllIsocurves => _showAllIsocurvesCheckBox?.Checked ?? false;
            private bool ShowKnotMultiplicity => _showKnotMultiplicityCheckbox?.Checked ?? false;

            private ToggleSwitch _conduitToggle;

            /// <summary>
            /// The color and width keys are also read by the conduit constructor as literal
            /// strings, so a key changed here and not there loses the persisted value.
            /// </summary>
            private const string UColorSetting = "KnotsDisplay_UColor";
            private const string VColorSetting = "KnotsDisplay_VColor";
            private const string CurveWidthSetting = "KnotsDisplay_CurveWidth";
            private const string ShowFullSurfaceSetting = "KnotsDisplay_ShowFullSurface";
            private const string ShowKnotMultiplicitySetting = "KnotsDisplay_ShowKnotMultiplicity";

            private NumericUpDownWithUnitParsing _curveWidthSpinner;
            /// <summary>
            /// The authoritative tracked sets; the conduit only sees copies made by UpdateConduit.
            /// </summary>
            private HashSet<System.Guid> _curveIds = new HashSet<System.Guid>();
            private HashSet<System.Guid> _surfaceIds = new HashSet<System.Guid>();
            /// <summary>
            /// Ids touched by document events since the last idle tick; OnRhinoIdle reconciles and
            /// clears both sets.
            /// </summary>
            private HashSet<System.Guid> _pendingDeleted = new HashSet<System.Guid>();
            private HashSet<System.Guid> _pendingAdded = new HashSet<System.Guid>();

            public event PropertyChangedEventHandler PropertyChanged;

            /// <summary>
            /// CallerMemberName fills in the calling property's name, so the UColor setter raises
            /// PropertyChanged for "UColor" without a literal string.
            /// </summary>
            private void RaisePropertyChanged([CallerMemberName] string propertyName = null)
            {
                PropertyChanged?.Invoke(this, new PropertyChangedEventArgs(propertyName));
            }

            /// <summary>
            /// Backed by the conduit rather than a field: the getter converts from System.Drawing
            /// to Eto, and the setter converts back, skips equal values, updates the conduit (which
            /// redraws), stores the packed ARGB value and notifies listeners.
            /// </summary>
            public Eto.Drawing.Color UColor
            {
                get => _conduit.UColor.ToEto();
                set
                {
                    var c = value.ToSystemDrawing();
                    if (_conduit.UColor == c)
                    {
                        return;
                    }

                    _conduit.UColor = c;
                    RhinoAppSettings.SetInteger(UColorSetting, c.ToArgb());
                    RaisePropertyChanged();
                }
            }

            public Eto.Drawing.Color VColor
            {
                get => _conduit.VColor.ToEto();
                set
                {
                    var c = value.ToSystemDrawing();
                    if (_conduit.VColor == c)
                    {
                        return;
                    }

                    _conduit.VColor = c;
                    RhinoAppSettings.SetInteger(VColorSetting, c.ToArgb());
                    RaisePropertyChanged();
                }
            }

            /// <summary>
            /// Makes a color swatch focusable and wraps it in a panel for the layout.
            /// </summary>
            private static Panel ColorPanel(ColorDrawable colorDrawable)
            {
                colorDrawable.CanFocus = true;
                return new Panel { Content = colorDrawable };
            }

            /// <summary>
            /// Fixes a cell's width so both color swatches line up in a 60-unit column.
            /// </summary>
            private static Panel FixedWidthCell(Control content, int width)
            {
                return new Panel { Width = width, Content = content };
            }

            /// <summary>
            /// Builds the UI, loads the persisted checkbox states and width, seeds the tracked sets
            /// from the current selection, pushes them to the conduit, then subscribes to document
            /// and idle events that OnClosed releases.
            /// </summary>
            public KnotsDisplayDialog(RhinoDoc doc, KnotsDisplayConduit conduit)
            {
                _doc = doc;
                _conduit = conduit;
                AutoSize = true;
                Resizable = false;
                Title = "Show Knots";

                this.UseRhinoStyle();
                Minimizable = false;
                Maximizable = false;
                ShowInTaskbar = false;

                var addObjectsButton = new ImageButton(
                    ResourceIds.PlusCircleSvg,
                    LocalizeString("Add Objects", 2712)
                );
                addObjectsButton.Click += (_, _) => { AddObjects(); };
                addObjectsButton.CanFocus = true;

                var removeObjectsButton = new ImageButton(
                    ResourceIds.RemoveObjectsSvg,
                    LocalizeString("Remove Objects", 2713)
                );
                removeObjectsButton.Click += (_, _) => { RemoveObjects(); };
                removeObjectsButton.CanFocus = true;

                var restoreDefaultsButton = new ImageButton(
                    ResourceIds.Svg_namedItemRestoreHotSvg,
                    LocalizeString("Restore Defaults", 2714)
                );
                restoreDefaultsButton.Click += (_, _) => { ResetToDefaults(); };
                restoreDefaultsButton.CanFocus = true;

                var helpButton = new ImageButton(
                    ResourceIds.Svg_namedItemHelpSvg,
                    LocalizeString("Help", 2715)
                );
                helpButton.CanFocus = true;

                var topRowLayout = new TopRowButtonLayout
                {
                    ItemPadding = Padding.Empty,
                    Items =
                    {
                        addObjectsButton,
                        removeObjectsButton,
                        restoreDefaultsButton,
                        helpButton
                    }
                };

                // Conduit enable/disable toggle
                _conduitToggle = new ToggleSwitch { ToolTip = LocalizeString("Toggle Knots Display", 423), IsOn = true };
                // The toggle is read on MouseUp; the conduit's Enabled flag follows IsOn and the
                // views are redrawn so the overlay appears or disappears at once.
                _conduitToggle.MouseUp += (_, _) =>
                {
                    _conduit.Enabled = _conduitToggle.IsOn;
                    _doc.Views.Redraw();
                };
                _showAllIsocurvesCheckBox = new CheckBox
                {
                    Text = LocalizeString("Show full surface", 2716),
                    Checked = RhinoAppSettings.GetBool(ShowFullSurfaceSetting, false)
                };
                // Each checkbox change is stored first, then UpdateConduit resends both flags,
                // read back through ShowAllIsocurves and ShowKnotMultiplicity, together with the
                // id sets.
                _showAllIsocurvesCheckBox.CheckedChanged += (s, e) =>
                {
                    var v = _showAllIsocurvesCheckBox.Checked ?? false;
                    RhinoAppSettings.SetBool(ShowFullSurfaceSetting, v);
                    UpdateConduit();
                };
                _showKnotMultiplicityCheckbox = new CheckBox
                {
                    Text = LocalizeString("Show knot multiplicity", 3439),
                    Checked = RhinoAppSettings.GetBool(ShowKnotMultiplicitySetting, false)
                };
                _showKnotMultiplicityCheckbox.CheckedChanged += (s, e) =>
                {
                    var v = _showKnotMultiplicityCheckbox.Checked ?? false;
                    RhinoAppSettings.SetBool(ShowKnotMultiplicitySetting, v);
                    UpdateConduit();
                };

                // Form default data-context to be self
                DataContext = this;

                // The swatches get the property names UColor and VColor, with the form itself as
                // DataContext just above; the padding argument is 15 on macOS and 20 elsewhere.
                int verticalPadding = Rhino.Runtime.HostUtils.RunningOnOSX ? 15 : 20;
                ColorDrawable uColorDrawable = new ColorDrawable(nameof(UColor), 30, verticalPadding) { FullWidth = true };
                ColorDrawable vColorDrawable = new ColorDrawable(nameof(VColor), 30, verticalPadding) { FullWidth = true };

                const int defaultCurveWidth = 2;
                // Reads the same width key the conduit read in its constructor, so the spinner and
                // the conduit start at the same value.
                int storedCurveWidth = RhinoAppSettings.GetInteger(CurveWidthSetting, defaultCurveWidth);

                // Width is limited to whole values from 1 to 8.
                _curveWidthSpinner = new NumericUpDownWithUnitParsing(useParsing: true)
                {
                    DecimalPlaces = 0,
                    MinValue = 1,
                    MaxValue = 8,
                    Increment = 1,
                    Value = storedCurveWidth,
                    Width = 60
                };
                _curveWidthSpinner.ValueChanged += (s, e) =>
                {
                    // The cast truncates the spinner's double; with zero decimal places the value
                    // is already whole.
                    var w = (int)_curveWidthSpinner.Value;
                    RhinoAppSettings.SetInteger(CurveWidthSetting, w);
                    _conduit.CurveWidth = w; // triggers Views.Redraw via the setter
                    _doc.Views.Redraw();
                };

                // The top row holds the action buttons, stretched, beside the toggle, which null
                // rows above and below centre vertically; the body stacks the color, width and
                // checkbox rows, with a trailing null taking up extra space.
                var content = new DynamicLayout
                {
                    Padding = Padding.Empty,
                    Spacing = RhinoLayout.Spacing(),
                    Rows =
                    {
                        new StackLayout
                        {
                            Orientation = Orientation.Horizontal,
                            Padding = new Padding(
                                left: 5,
                                top: Rhino.Runtime.HostUtils.RunningOnOSX ? 8 : 5,
                                right: 10,
                                bottom: 5
                            ),
                            Spacing = 4,
                            VerticalContentAlignment = VerticalAlignment.Stretch,
                            Items =
                            {
                                new StackLayoutItem(topRowLayout, expand: true),
                                new TableLayout
                                {
                                    Padding = new Padding(0, 5, 0, 0),
                                    Rows =
                                    {
                                        null,
                                        new TableRow(null, new TableCell(_conduitToggle, false)),
                                        null
                                    }
                                }
                            }
                        },
                        new DynamicLayout
                        {
                            Spacing = RhinoLayout.Spacing(),
                            Padding = new Padding(10, 0, 10, 10),
                            Rows =
                            {
                                new TableLayout
                                {
                                    Rows =
                                    {
                                        new TableRow(
                                            new TableCell(new Label { Text = LocalizeString("U color", 2718) }),
                                            null,
                                            FixedWidthCell(ColorPanel(uColorDrawable), 60)
                                        )
                                    }
                                },
                                new TableLayout
                                {
                                    Rows =
                                    {
                                        new TableRow(
                                            new TableCell(new Label { Text = LocalizeString("V color", 2719) }),
                                            null,
                                            FixedWidthCell(ColorPanel(vColorDrawable), 60)
                                        )
                                    }
                                },
                                new TableLayout
                                {
                                    Rows =
                                    {
                                        new TableRow(
                                            new TableCell(new Label { Text = LocalizeString("Wire Thickness", 2717) }),
                                            null,
                                            _curveWidthSpinner
                                        )
                                    }
                                },
                                _showAllIsocurvesCheckBox,
                                _showKnotMultiplicityCheckbox,
                                null
                            }
                        }
                    }
                };

                Content = content;

                // Initialize with current selection
                foreach (Rhino.DocObjects.RhinoObject rhinoObj in doc.Objects.GetSelectedObjects(false, false))
                {
                    // Curves are tested first; anything else counts as a surface if it is a
                    // Surface or a Brep with at least one face, and other types are ignored.
                    // AddObjects and OnObjectUndeleted repeat the same rule.
                    if (rhinoObj.Geometry is Curve)
                    {
                        _curveIds.Add(rhinoObj.Id);
                    }
                    else if (rhinoObj.Geometry is Surface ||
                             (rhinoObj.Geometry is Brep brep && brep.Faces.Count > 0))
                    {
                        _surfaceIds.Add(rhinoObj.Id);
                    }
                }
                UpdateConduit();

                // Static events keep references to this form's handlers, which is why OnClosed
                // removes each one; a closed dialog would otherwise keep receiving events.
                RhinoDoc.DeleteRhinoObject += OnObjectDeleted;
                RhinoDoc.AddRhinoObject += OnObjectAdded;
                RhinoDoc.UndeleteRhinoObject += OnObjectUndeleted;
                RhinoDoc.ActiveDocumentChanged += OnActiveDocumentChanged;
                RhinoApp.Idle += OnRhinoIdle;
            }

            /// <summary>
            /// The redraw on a document switch lets PostDrawObjects and DrawOverlay re-run their
            /// active-document check.
            /// </summary>
            private void OnActiveDocumentChanged(object sender, DocumentEventArgs e)
            {
                _doc.Views.Redraw();
            }

            /// <summary>
            /// Restores the built-in defaults. Colors go through the UColor and VColor setters so
            /// they are stored and notified, and the conduit flags are also set directly.
            /// </summary>
            private void ResetToDefaults()
            {
                const bool defaultShowFull = false;
                const bool defaultShowMultiplicity = false;
                const int defaultWidth = 2;

                Color defaultU = System.Drawing.Color.FromArgb(255, 150, 75, 75);
                Color defaultV = System.Drawing.Color.FromArgb(255, 75, 150, 75);

                UColor = defaultU.ToEto();
                VColor = defaultV.ToEto();

                _showAllIsocurvesCheckBox.Checked = defaultShowFull;
                _showKnotMultiplicityCheckbox.Checked = defaultShowMultiplicity;
                _conduit.SetShowAllIsocurves(defaultShowFull);
                _conduit.SetShowMultiplicity(defaultShowMultiplicity);

                // Spinner value, conduit width and stored setting are each set explicitly, so the
                // width is restored even if the spinner value did not change.
                _curveWidthSpinner.Value = defaultWidth;
                _conduit.CurveWidth = defaultWidth;
                RhinoAppSettings.SetInteger(CurveWidthSetting, defaultWidth);

                _doc.Views.Redraw();
            }

            protected override void OnClosed(EventArgs e)
            {
                // base.OnClosed raises the Closed event, so the teardown registered by RunCommand
                // runs before the unsubscriptions below.
                base.OnClosed(e);

                RhinoDoc.DeleteRhinoObject -= OnObjectDeleted;
                RhinoDoc.AddRhinoObject -= OnObjectAdded;
                RhinoDoc.UndeleteRhinoObject -= OnObjectUndeleted;
                RhinoDoc.ActiveDocumentChanged -= OnActiveDocumentChanged;
                RhinoApp.Idle -= OnRhinoIdle;
            }

            /// <summary>
            /// Only tracked ids are queued; Rhino reports an edit of an object as a delete followed
            /// by an add with the same id, which the idle handler recognises.
            /// </summary>
            private void OnObjectDeleted(object sender, Rhino.DocObjects.RhinoObjectEventArgs e)
            {
                if (_curveIds.Contains(e.ObjectId) || _surfaceIds.Contains(e.ObjectId))
                    _pendingDeleted.Add(e.ObjectId);
            }

            /// <summary>
            /// Queues adds only for ids already tracked, so newly created objects never join the
            /// sets by themselves.
            /// </summary>
            private void OnObjectAdded(object sender, Rhino.DocObjects.RhinoObjectEventArgs e)
            {
                if (_curveIds.Contains(e.ObjectId) || _surfaceIds.Contains(e.ObjectId))
                    _pendingAdded.Add(e.ObjectId);
            }

            private void OnObjectUndeleted(object sender, Rhino.DocObjects.RhinoObjectEventArgs e)
            {
                // Undeleted objects are recognised by their geometry type.
                var obj = _doc.Objects.FindId(e.ObjectId);
                // Unlike the add handler, the id need not be tracked already; any curve, surface
                // or Brep with faces qualifies.
                if (obj == null) return;

                if (obj.Geometry is Curve ||
                    obj.Geometry is Surface ||
                    (obj.Geometry is Brep brep && brep.Faces.Count > 0))
                    _pendingAdded.Add(e.ObjectId);
            }

            /// <summary>
            /// Reconciles on idle, after the events from one operation have arrived. Example:
            /// moving a tracked curve queues its id in both sets, so it stays tracked; deleting it
            /// queues only a delete, so it is removed from both sets and the conduit is updated. An
            /// id added without a matching delete is just cleared.
            /// </summary>
            private void OnRhinoIdle(object sender, EventArgs e)
            {
                bool changed = false;
                foreach (var id in _pendingDeleted)
                {
                    if (_pendingAdded.Contains(id))
                    {
                        // Add cancels delete - active move or undo
                        UpdateConduit();
                    }
                    else
                    {
                        // Pure delete - remove from tracked sets
                        _curveIds.Remove(id);
                        _surfaceIds.Remove(id);
                        changed = true;
                    }
                }
                if (changed) UpdateConduit();
                // Both queues are cleared every tick, so events never carry over to a later idle.
                _pendingDeleted.Clear();
                _pendingAdded.Clear();
            }

            /// <summary>
            /// Prompts for one or more objects (GetMultiple(1, 0): at least one, no upper limit)
            /// filtered to curves, surfaces and Breps; a cancel or failure returns before the sets
            /// change. Sets ignore duplicates, so picking an already tracked object adds nothing.
            /// </summary>
            public void AddObjects()
            {
                var go = new GetObject();
                go.SetCommandPrompt("Select curves and surfaces to show knots");
                go.GeometryFilter = Rhino.DocObjects.ObjectType.Curve | Rhino.DocObjects.ObjectType.Surface | Rhino.DocObjects.ObjectType.Brep;
                go.GetMultiple(1, 0);

                if (go.CommandResult() != Rhino.Commands.Result.Success)
                    return;

                for (int i = 0; i < go.ObjectCount; i++)
                {
                    var objRef = go.Object(i);
                    if (objRef != null)
                    {
                        if (objRef.Geometry() is Curve)
                        {
                            _curveIds.Add(objRef.ObjectId);
                        }
                        else if (objRef.Geometry() is Surface ||
                                 (objRef.Geometry() is Brep brep && brep.Faces.Count > 0))
                        {
                            _surfaceIds.Add(objRef.ObjectId);
                        }
                    }
                }

                UpdateConduit();
            }

            /// <summary>
            /// Same picker as AddObjects; each picked id is removed from both sets whatever its
            /// type, and ids that were never tracked are ignored.
            /// </summary>
            private void RemoveObjects()
            {
                var go = new GetObject();
                go.SetCommandPrompt("Select curves and surfaces to remove from knot analysis");
                go.GeometryFilter = Rhino.DocObjects.ObjectType.Curve | Rhino.DocObjects.ObjectType.Surface | Rhino.DocObjects.ObjectType.Brep;
                go.GetMultiple(1, 0);

                if (go.CommandResult() != Rhino.Commands.Result.Success)
                    return;

                for (int i = 0; i < go.ObjectCount; i++)
                {
                    var objRef = go.Object(i);
                    if (objRef != null)
                    {
                        _curveIds.Remove(objRef.ObjectId);
                        _surfaceIds.Remove(objRef.ObjectId);
                    }
                }

                UpdateConduit();
            }

            /// <summary>
            /// The single place where the dialog's state reaches the conduit: copies of both id
            /// sets plus the two checkbox flags, followed by a redraw so the change shows at once.
            /// </summary>
            private void UpdateConduit()
            {
                _conduit.SetObjectIds(_curveIds, _surfaceIds);
                _conduit.SetShowAllIsocurves(ShowAllIsocurves);
                _conduit.SetShowMultiplicity(ShowKnotMultiplicity);
                _doc.Views.Redraw();
            }
        }
    }
}
