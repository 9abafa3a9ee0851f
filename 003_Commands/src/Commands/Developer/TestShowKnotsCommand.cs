/*
 * Hidden developer command that draws the knot structure of chosen curves and surfaces over the
 * Rhino viewports. The command keeps one display conduit and one modeless dialog in static fields.
 * The first run builds both and prompts for objects, and later runs while the dialog is open only
 * prompt for more. The dialog owns the tracked id sets, the color and width controls and their
 * persisted settings, and it hands copies of the id sets to the conduit through UpdateConduit. The
 * conduit reads those copies in DrawOverlay. Document delete, add and undelete events are buffered
 * and settled when Rhino goes idle.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using Eto.Forms;
using Rhino;
using Rhino.Commands;
using Rhino.Display;
using Rhino.DocObjects;
using Rhino.FileIO;
using Rhino.Geometry;
using Rhino.Input;
using Rhino.Input.Custom;
using Rhino.Resources;
using Rhino.Resources.Assets.Rhino.Eto;
using Rhino.UI;
using Rhino.UI.Controls;
using static Rhino.UI.Localization;

namespace Commands.Commands.Developer
{
    [CommandStyle(Style.Hidden)]
    public class TestShowKnotsCommand : Rhino.Commands.Command
    {
        /// <summary>
        /// Because these fields are static, only one dialog and one conduit exist across runs. The
        /// first run sets both, and the Closed handler sets both back to null, which lets the next
        /// run start fresh.
        /// </summary>
        private static KnotsDisplayConduit _conduit;
        private static KnotsDisplayDialog _dialog;

        public override string EnglishName => "TestShowKnots";

        protected override Result RunCommand(RhinoDoc doc, RunMode mode)
        {
            // While the dialog is open, another run only adds objects to it and builds nothing
            // new.
            if (_dialog != null)
            {
                _dialog.AddObjects();
                doc.Objects.UnselectAll();
                return Result.Success;
            }

            // The conduit must exist before the dialog, because the dialog constructor reads its
            // colors and pushes the initial ids into it.
            _conduit = new KnotsDisplayConduit(doc);
            _conduit.Enabled = true;

            _dialog = new KnotsDisplayDialog(doc, _conduit);

            _dialog.Closing += (sender, e) => EtoExtensions.SavePosition(_dialog);
            // Closing stops the drawing and clears both static fields, then redraws so the overlay
            // disappears from the views.
            _dialog.Closed += (sender, e) =>
            {
                _conduit.Enabled = false;
                _conduit = null;
                _dialog = null;

                doc.Views.Redraw();
            };

            // The saved position is applied before Show. AddObjects runs after Show, so the object
            // prompt appears with the dialog already visible. UnselectAll then clears the
            // selection left by that pick.
            EtoExtensions.RestorePosition(_dialog);
            _dialog.Show(doc);
            _dialog.AddObjects();
            doc.Objects.UnselectAll();

            return Result.Success;
        }

        /// <summary>
        /// Draws the knots of the tracked ids. It holds its own copies of the ids, colors, width
        /// and mode. Each id is looked up in the document on every draw, so deleted or hidden
        /// objects are skipped without removing their ids.
        /// </summary>
        private class KnotsDisplayConduit : DisplayConduit
        {
            private readonly RhinoDoc _doc;

            private HashSet<Guid> _curveIds = new();
            private HashSet<Guid> _surfaceIds = new();
            /// <summary>
            /// These defaults match the ones in ResetToDefaults and the fallback values read in the
            /// constructor, which overwrites them.
            /// </summary>
            private Color _uColor = Color.FromArgb(255, 150, 75, 75);
            private Color _vColor = Color.FromArgb(255, 75, 150, 75);
            private int _curveWidth = 2;
            private bool _showAllIsocurves = false;

            public Color UColor
            {
                get => _uColor;
                set
                {
                    // The equality check avoids a redraw when the value has not changed.
                    if (_uColor != value)
                    {
                        _uColor = value;
                        // _conduit is the outer command's static field. When it is this same
                        // instance, the nested set finds the value already stored and returns, so
                        // the equality check also ends the re-entry.
                        _conduit.UColor = value;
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
                        _conduit.VColor = value;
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
            /// Only stores the flag and does not redraw. UpdateConduit redraws right after calling
            /// this.
            /// </summary>
            public void SetShowAllIsocurves(bool value)
            {
                _showAllIsocurves = value;
            }

            /// <summary>
            /// Colors are persisted as ARGB integers and rebuilt with FromArgb(int). For example,
            /// the U default A255 R150 G75 B75 is stored as 0xFF964B4B. These keys must match the
            /// dialog's setting constants.
            /// </summary>
            public KnotsDisplayConduit(RhinoDoc doc)
            {
                _doc = doc;

                // Load saved UI persistent defaults
                int uColor = RhinoAppSettings.GetInteger("KnotsDisplay_UColor", Color.FromArgb(255, 150, 75, 75).ToArgb());
                int vColor = RhinoAppSettings.GetInteger("KnotsDisplay_VColor", Color.FromArgb(255, 75, 150, 75).ToArgb());

                _uColor = Color.FromArgb(uColor);
                _vColor = Color.FromArgb(vColor);
                _curveWidth = RhinoAppSettings.GetInteger("KnotsDisplay_CurveWidth", 2);
            }

            /// <summary>
            /// Copies the sets, so later edits in the dialog do not reach drawing until the next
            /// call.
            /// </summary>
            public void SetObjectIds(HashSet<Guid> curveIds, HashSet<Guid> surfaceIds)
            {
                _curveIds = new HashSet<Guid>(curveIds);
                _surfaceIds = new HashSet<Guid>(surfaceIds);
            }

            /// <summary>
            /// Returns true when param is within tolerance of either end of the face domain in the
            /// other direction: direction 0 compares against the V domain and any other value
            /// against the U domain. This check only runs for an outer-loop trim that has an edge
            /// with an edge curve, and the edge curve itself is not examined. With V domain [0,5]
            /// and direction 0, param 5.0000001 gives true, and param 2 gives false.
            /// </summary>
            private static bool IsBoundaryIsocurveVisible(BrepFace face, int direction, double param, double tolerance = 1e-6)
            {
                foreach (var loop in face.Loops)
                {
                    if (loop.LoopType != BrepLoopType.Outer) continue;

                    foreach (var trim in loop.Trims)
                    {
                        var edge = trim.Edge;
                        if (edge == null) continue;

                        var edgeCurve = edge.EdgeCurve;
                        if (edgeCurve == null) continue;

                        if (direction == 0)
                        {
                            var vDomain = face.Domain(1);
                            if (Math.Abs(param - vDomain.Min) < tolerance || Math.Abs(param - vDomain.Max) < tolerance)
                                return true;
                        }
                        else
                        {
                            var uDomain = face.Domain(0);
                            if (Math.Abs(param - uDomain.Min) < tolerance || Math.Abs(param - uDomain.Max) < tolerance)
                                return true;
                        }
                    }
                }

                return false;
            }

            /// <summary>
            /// Runs in the overlay pass of each view. Curve knots become X markers, and surface
            /// knots become isocurves.
            /// </summary>
            protected override void DrawOverlay(DrawEventArgs e)
            {
                // Display knots for selected curves
                foreach (var curveId in _curveIds)
                {
                    var rhObj = _doc.Objects.FindId(curveId);
                    if (rhObj == null || !rhObj.Visible) continue;

                    var curve = rhObj.Geometry as Curve;
                    // Converting to NURBS makes knots available for any curve type. Geometry that
                    // is not a curve, or that fails to convert, is skipped.
                    var nurbsCurve = curve?.ToNurbsCurve();
                    if (nurbsCurve == null) continue;

                    var domain = nurbsCurve.Domain;
                    for (int i = 0; i < nurbsCurve.Knots.Count; i++)
                    {
                        double k = nurbsCurve.Knots[i];
                        // Knots outside the domain are not drawn. For a domain [0,10], a knot of
                        // -1 is skipped, and repeated interior knots draw overlapping markers at
                        // one point.
                        if (k < domain.Min || k > domain.Max) continue;

                        // Curve knots always use the U color, at marker size 5.
                        e.Display.DrawPoint(nurbsCurve.PointAt(k), PointStyle.X, 5, UColor);
                    }
                }

                // Get knots for selected surfaces or breps
                foreach (var surfaceId in _surfaceIds)
                {
                    var rhObj = _doc.Objects.FindId(surfaceId);
                    if (rhObj == null || !rhObj.Visible) continue;

                    Surface surface = null;
                    // A plain Surface also matches below and replaces this null with a Brep built
                    // from it, so both kinds share the face loop.
                    Brep brep = rhObj.Geometry as Brep;

                    // A plain Surface is assigned to surface and turned into a Brep, so the
                    // drawing below runs for its faces too.
                    if (rhObj.Geometry is Surface rhSurface)
                    {
                        surface = rhSurface;
                        brep = rhSurface.ToBrep();
                    }
                    if (brep != null && brep.Faces.Count > 0)
                    {
                        foreach (var face in brep.Faces)
                        {
                            // Knots come from the untrimmed underlying surface converted to NURBS,
                            // while the trimmed face is still used for TrimAwareIsoCurve.
                            var faceSurface = face.UnderlyingSurface()?.ToNurbsSurface();
                            if (faceSurface == null) continue;

                            if (_showAllIsocurves)
                            {
                                // Draw all isocurves
                                for (int i = 0; i < faceSurface.KnotsV.Count; i++)
                                {
                                    // IsoCurve(0, v) holds v constant, so each V knot gives a
                                    // curve running along U, drawn in the U color. The U-knot loop
                                    // below uses direction 1 and the V color. This mode includes
                                    // the domain-end knots and ignores trims.
                                    double v = faceSurface.KnotsV[i];
                                    var iso = faceSurface.IsoCurve(0, v);
                                    if (iso != null) e.Display.DrawCurve(iso, UColor, CurveWidth);
                                }
                                for (int i = 0; i < faceSurface.KnotsU.Count; i++)
                                {
                                    double u = faceSurface.KnotsU[i];
                                    var iso = faceSurface.IsoCurve(1, u);
                                    if (iso != null) e.Display.DrawCurve(iso, VColor, CurveWidth);
                                }
                            }
                            else
                            {
                                // Draw only isocurves on trimmed regions
                                for (int i = 0; i < faceSurface.KnotsV.Count; i++)
                                {
                                    double v = faceSurface.KnotsV[i];
                                    var domain = faceSurface.Domain(1);
                                    // Knots within 1e-6 of the domain ends are skipped, because
                                    // their isocurves lie on the untrimmed surface edges. For V
                                    // knots 0,0,0,1,2,4,4,4 on domain [0,4], only the curves at 1
                                    // and 2 are drawn.
                                    if (Math.Abs(v - domain.Min) < 1e-6 || Math.Abs(v - domain.Max) < 1e-6) continue;

                                    // Returns only the pieces of the isocurve inside the face's
                                    // trims. A null result draws nothing.
                                    var curves = face.TrimAwareIsoCurve(0, v);
                                    if (curves != null)
                                    {
                                        foreach (var curve in curves)
                                            e.Display.DrawCurve(curve, UColor, CurveWidth);
                                    }
                                }
                                for (int i = 0; i < faceSurface.KnotsU.Count; i++)
                                {
                                    double u = faceSurface.KnotsU[i];
                                    var domain = faceSurface.Domain(0);
                                    // This is the same end-knot rule applied to U knots, whose
                                    // trimmed isocurves run along V in the V color.
                                    if (Math.Abs(u - domain.Min) < 1e-6 || Math.Abs(u - domain.Max) < 1e-6) continue;

                                    var curves = face.TrimAwareIsoCurve(1, u);
                                    if (curves != null)
                                    {
                                        foreach (var curve in curves)
                                            e.Display.DrawCurve(curve, VColor, CurveWidth);
                                    }
                                }
                            }
                        }
                    }
                }
            }
        }


        /// <summary>
        /// Modeless panel that owns the tracked ids and the persisted display settings. Every
        /// change to the sets or the mode ends in UpdateConduit, which is the only way these values
        /// reach the conduit.
        /// </summary>
        private class KnotsDisplayDialog : Form
        {
            /// <summary>
            /// Reads false if the checkbox has not been created yet or its Checked value is null.
            /// </summary>
            private bool ShowAllIsocurves => _showAllIsocurvesCheckBox?.Checked ?? false;

            private readonly RhinoDoc _doc;
            private readonly KnotsDisplayConduit _conduit;
            private readonly HashSet<Guid> _curveIds = new();
            private readonly HashSet<Guid> _surfaceIds = new();
            /// <summary>
            /// Filled by document events and emptied in OnRhinoIdle, so each idle pass only sees
            /// the events since the previous pass.
            /// </summary>
            private readonly HashSet<Guid> _pendingDeleted = new();
            private readonly HashSet<Guid> _pendingAdded = new();
            private CheckBox _showAllIsocurvesCheckBox;
            private ColorPicker _uColorPicker;
            private ColorPicker _vColorPicker;

            /// <summary>
            /// These keys are shared with the conduit constructor, which reads the same settings.
            /// </summary>
            private const string UColorSetting = "KnotsDisplay_UColor";
            private const string VColorSetting = "KnotsDisplay_VColor";
            private const string CurveWidthSetting = "KnotsDisplay_CurveWidth";
            private const string ShowFullSurfaceSetting = "KnotsDisplay_ShowFullSurface";
            private NumericUpDownWithUnitParsing _curveWidthSpinner;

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

                // The button icon size comes from a shared setting, defaulting to 16.
                var buttonSize = RhinoAppSettings.GetInteger("TopRowButtonsSize", 16);

                // Add Objects button
                var addObjectsButton = new ImageButton
                {
                    ToolTip = LocalizeString("Add Objects", 2712) ,
                    Image = Icons.TryGet(ResourceIds.PlusCircleSvg, new Eto.Drawing.Size(buttonSize, buttonSize))
                };
                addObjectsButton.Click += (_, _) => AddObjects();
                addObjectsButton.CanFocus = true;

                // Remove Objects button
                var removeObjectsButton = new ImageButton
                {
                    ToolTip = LocalizeString("Remove Objects", 2713),
                    Image = Icons.TryGet(ResourceIds.RemoveObjectsSvg, new Eto.Drawing.Size(buttonSize, buttonSize))
                };
                removeObjectsButton.Click += (_, _) => RemoveObjects();
                removeObjectsButton.CanFocus = true;

                // Restore Defaults button
                var restoreDefaultsButton = new ImageButton
                {
                    ToolTip = LocalizeString("Restore Defaults", 2714) ,
                    Image = Icons.TryGet(ResourceIds.RestoreDefaultsSvg, new Eto.Drawing.Size(buttonSize, buttonSize)),
                };
                restoreDefaultsButton.Click += (_, _) => ResetToDefaults();
                restoreDefaultsButton.CanFocus = true;

                // Other tool buttons row
                var helpButton = new ImageButton
                {
                    ToolTip = LocalizeString("Help", 2715),
                    Image = Icons.TryGet(ResourceIds.HelpSvgHelpSvg, new Eto.Drawing.Size(buttonSize, buttonSize)),
                };

                helpButton.CanFocus = true;

                var topButtonsRow = new RhinoButtonRow { Spacing = 2 };
                topButtonsRow.AddButton(addObjectsButton);
                topButtonsRow.AddButton(removeObjectsButton);

                var utilityButtonsRow = new RhinoButtonRow { Spacing = 2 };
                utilityButtonsRow.AddButton(restoreDefaultsButton);
                utilityButtonsRow.AddButton(helpButton);

                // The initial state comes from the persisted setting. Each toggle writes the
                // setting and pushes the mode through UpdateConduit.
                _showAllIsocurvesCheckBox = new CheckBox
                {
                    Text = LocalizeString("Show full surface", 2716),
                    Checked = RhinoAppSettings.GetBool(ShowFullSurfaceSetting, false)
                };
                _showAllIsocurvesCheckBox.CheckedChanged += (s, e) =>
                {
                    bool value = _showAllIsocurvesCheckBox.Checked ?? false;
                    RhinoAppSettings.SetBool(ShowFullSurfaceSetting, value);
                    UpdateConduit();
                };

                // Color pickers for u and v knots
                _uColorPicker = new ColorPicker
                {
                    Value = _conduit.UColor.ToEto(),
                    Width = 60
                };
                _vColorPicker = new ColorPicker
                {
                    Value = _conduit.VColor.ToEto(),
                    Width = 60
                };

                // The picker color is converted to System.Drawing for the conduit, whose setter
                // redraws, and stored as an ARGB integer.
                _uColorPicker.ValueChanged += (s, e) =>
                {
                    var sysColor = _uColorPicker.Value.ToSystemDrawing();
                    _conduit.UColor = sysColor;
                    RhinoAppSettings.SetInteger(UColorSetting, sysColor.ToArgb());
                };
                _vColorPicker.ValueChanged += (s, e) =>
                {
                    var sysColor = _vColorPicker.Value.ToSystemDrawing();
                    _conduit.VColor = sysColor;
                    RhinoAppSettings.SetInteger(VColorSetting, sysColor.ToArgb());
                };

                var curveWidthLabel = new Label { Text = LocalizeString("Wire Thickness ", 2717) };
                var defaultWidth = 2;
                // The stored width becomes the spinner's starting value.
                int widthIndex = RhinoAppSettings.GetInteger(CurveWidthSetting, defaultWidth);

                // Whole-number widths from 1 to 8.
                _curveWidthSpinner = new(true)
                {
                    DecimalPlaces = 0,
                    MinValue = 1,
                    MaxValue = 8,
                    Increment = 1,
                    Value = widthIndex,
                    Width = 60
                };
                // The cast truncates the spinner's double, for example 3.0 becomes 3. The width is
                // persisted and set on the conduit, whose setter redraws only when the width
                // changed, and then the views redraw again.
                _curveWidthSpinner.ValueChanged += (s, e) =>
                {
                    // Rounding/conversion
                    int width = (int)_curveWidthSpinner.Value;
                    RhinoAppSettings.SetInteger(CurveWidthSetting, width);
                    _conduit.CurveWidth = width;
                    _doc.Views.Redraw();
                };

                var layout = new DynamicLayout
                {
                    Padding = new Eto.Drawing.Padding(10),
                    Spacing = new Eto.Drawing.Size(5, 5)
                };

                // Top row: the null middle cell separates the add and remove buttons from the
                // restore and help buttons.
                layout.AddRow(new TableLayout
                {
                    Rows =
                    {
                        new TableRow(topButtonsRow, null, utilityButtonsRow)
                    }
                });

                layout.AddRow(new TableLayout
                {
                    Rows = { new TableRow(new Label { Text = LocalizeString("U color", 2718) }, null, _uColorPicker) }
                });

                layout.AddRow(new TableLayout
                {
                    Rows = { new TableRow(new Label { Text = LocalizeString("V color", 2719) }, null, _vColorPicker) }
                });

                layout.AddRow(new TableLayout
                {
                    Rows = { new TableRow(curveWidthLabel, null, _curveWidthSpinner) }
                });

                layout.AddRow(_showAllIsocurvesCheckBox);
                layout.AddRow(null);

                Content = layout;

                // Objects already selected when the dialog opens are tracked at once. Curves go to
                // the curve set, while a Surface or a Brep with at least one face goes to the
                // surface set, and anything else is ignored. AddObjects and OnObjectUndeleted use
                // the same test.
                foreach (var obj in _doc.Objects.GetSelectedObjects(false, false))
                {
                    if (obj.Geometry is Curve)
                        _curveIds.Add(obj.Id);
                    else if (obj.Geometry is Surface || (obj.Geometry is Brep brep && brep.Faces.Count > 0))
                        _surfaceIds.Add(obj.Id);
                }

                UpdateConduit();

                // These are static document events. OnClosed removes each handler, otherwise they
                // would keep firing into this dialog after it closes.
                RhinoDoc.DeleteRhinoObject += OnObjectDeleted;
                RhinoDoc.AddRhinoObject += OnObjectAdded;
                RhinoDoc.UndeleteRhinoObject += OnObjectUndeleted;
                RhinoApp.Idle += OnRhinoIdle;
            }

            /// <summary>
            /// The values here must match the conduit's field defaults and constructor fallbacks.
            /// Width 2 matches defaultWidth in the constructor.
            /// </summary>
            private void ResetToDefaults()
            {
                var defaultU = Color.FromArgb(255, 150, 75, 75);
                var defaultV = Color.FromArgb(255, 75, 150, 75);
                var defaultShowAll = false;

                _uColorPicker.Value = defaultU.ToEto();
                _vColorPicker.Value = defaultV.ToEto();
                _showAllIsocurvesCheckBox.Checked = defaultShowAll;

                _conduit.UColor = defaultU;
                _conduit.VColor = defaultV;
                _conduit.SetShowAllIsocurves(defaultShowAll);

                RhinoAppSettings.SetInteger(UColorSetting, defaultU.ToArgb());
                RhinoAppSettings.SetInteger(VColorSetting, defaultV.ToArgb());

                _curveWidthSpinner.Value = 2;
                _conduit.CurveWidth = 2;
                RhinoAppSettings.SetInteger(CurveWidthSetting, 2);

                _doc.Views.Redraw();
            }

            protected override void OnClosed(EventArgs e)
            {
                base.OnClosed(e);
                RhinoDoc.DeleteRhinoObject -= OnObjectDeleted;
                RhinoDoc.AddRhinoObject -= OnObjectAdded;
                RhinoDoc.UndeleteRhinoObject -= OnObjectUndeleted;
                RhinoApp.Idle -= OnRhinoIdle;
            }

            /// <summary>
            /// Only tracked ids are recorded. The id stays in the sets until the idle pass decides
            /// whether to drop it.
            /// </summary>
            private void OnObjectDeleted(object sender, RhinoObjectEventArgs e)
            {
                if (_curveIds.Contains(e.ObjectId) || _surfaceIds.Contains(e.ObjectId))
                    _pendingDeleted.Add(e.ObjectId);
            }

            /// <summary>
            /// Because a deleted id stays tracked until idle, an id that is deleted and then added
            /// again before idle matches here and is kept.
            /// </summary>
            private void OnObjectAdded(object sender, RhinoObjectEventArgs e)
            {
                if (_curveIds.Contains(e.ObjectId) || _surfaceIds.Contains(e.ObjectId))
                    _pendingAdded.Add(e.ObjectId);
            }

            /// <summary>
            /// Any undeleted curve, surface or brep with faces is recorded, whether tracked or not.
            /// pendingAdded is only checked against pendingDeleted in OnRhinoIdle.
            /// </summary>
            private void OnObjectUndeleted(object sender, RhinoObjectEventArgs e)
            {
                var obj = _doc.Objects.FindId(e.ObjectId);
                if (obj == null) return;

                if (obj.Geometry is Curve)
                {
                    _pendingAdded.Add(e.ObjectId);
                }
                else if (obj.Geometry is Surface || (obj.Geometry is Brep brep && brep.Faces.Count > 0))
                {
                    _pendingAdded.Add(e.ObjectId);
                }
            }

            /// <summary>
            /// Example: if A was deleted and re-added and B was only deleted, A triggers a refresh
            /// and stays tracked, while B is removed from both sets and triggers one more refresh.
            /// Both pending sets are then cleared.
            /// </summary>
            private void OnRhinoIdle(object sender, EventArgs e)
            {
                bool changed = false;

                foreach (var id in _pendingDeleted)
                {
                    if (_pendingAdded.Contains(id))
                    {
                        UpdateConduit();
                        continue;
                    }

                    _curveIds.Remove(id);
                    _surfaceIds.Remove(id);
                    changed = true;
                }

                if (changed)
                    UpdateConduit();

                _pendingDeleted.Clear();
                _pendingAdded.Clear();
            }

            public void AddObjects()
            {
                // GetMultiple(1, 0) needs at least one object and sets no upper limit. A cancelled
                // pick returns without changes, and the HashSets ignore ids already tracked.
                var go = new GetObject();
                go.SetCommandPrompt("Select curves and surfaces to show knots");
                go.GeometryFilter = ObjectType.Curve | ObjectType.Surface | ObjectType.PolysrfFilter;
                go.GetMultiple(1, 0);

                if (go.CommandResult() != Result.Success) return;

                for (int i = 0; i < go.ObjectCount; i++)
                {
                    var objRef = go.Object(i);

                    if (objRef != null)
                    {
                        if (objRef.Geometry() is Curve)
                            _curveIds.Add(objRef.ObjectId);
                        else if (objRef.Geometry() is Surface || (objRef.Geometry() is Brep brep && brep.Faces.Count > 0))
                            _surfaceIds.Add(objRef.ObjectId);
                    }
                }

                UpdateConduit();
            }

            /// <summary>
            /// Each picked id is removed from both sets whatever its type. Ids that were not
            /// tracked are ignored.
            /// </summary>
            private void RemoveObjects()
            {
                var go = new GetObject();
                go.SetCommandPrompt("Select curves and surfaces to remove from knot analysis");
                go.GeometryFilter = ObjectType.Curve | ObjectType.Surface | ObjectType.PolysrfFilter;
                go.GetMultiple(1, 0);

                if (go.CommandResult() != Result.Success) return;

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
            /// Sends fresh copies of the sets and the current mode to the conduit, then redraws so
            /// the change shows.
            /// </summary>
            private void UpdateConduit()
            {
                _conduit.SetObjectIds(_curveIds, _surfaceIds);
                _conduit.SetShowAllIsocurves(ShowAllIsocurves);

                _doc.Views.Redraw();
            }
        }
    }
}
