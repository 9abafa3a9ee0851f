/*
 * Builds a modal options dialog for clipping drawings and moves values both ways between its
 * controls and a SectionDialogData instance. The constructor creates the controls, wires their
 * events, lays them out, copies the data into them and sets which controls are enabled. Any
 * checkbox or dropdown change re-runs UpdateEnabledStates, so dependent options stay disabled
 * while their parent option is off. When the dialog is confirmed, the nested view model's
 * OkToClose writes every control back into the same data object. It keeps the dialog open with an
 * error box if the reference point text cannot be parsed.
 */
using Eto.Drawing;
using Eto.Forms;
using Rhino;
using Rhino.Commands;
using Rhino.Geometry;
using Rhino.Input;
using Rhino.Input.Custom;
using Rhino.UI;
using Rhino.UI.Controls;
using Rhino.UI.Forms;
using System;
using System.Globalization;

namespace Commands.Commands.Developer
{
    /// <summary>
    /// Edits the SectionDialogData passed to the constructor in place rather than returning a copy,
    /// so the caller reads results from that same object after the dialog closes.
    /// </summary>
    public class SectionDialog : CommandDialog
    {
        /// <summary>
        /// Must not be null; the constructor throws ArgumentNullException otherwise.
        /// </summary>
        private readonly RhinoDoc _doc;
        /// <summary>
        /// Shared with the reference point picker and the view model; both write to it directly.
        /// </summary>
        private readonly SectionDialogData _data;
        private readonly Plane _clipPlane;

        // Widgets kept as fields so we can wire up events and load/apply values.
        private readonly Eto.Forms.CheckBox _cbInPlace;
        private readonly Eto.Forms.CheckBox _cbAutoUpdate;
        private readonly Eto.Forms.TextBox _tbReference;
        private readonly Eto.Forms.Button _btnPickReference;
        private readonly Eto.Forms.DropDown _ddProjection;
        private readonly Eto.Forms.Label _lblProjection;
        /// <summary>
        /// Not readonly because it is assigned in BuildContent rather than in the constructor body.
        /// </summary>
        private Eto.Forms.Panel _backgroundOptions;

        private Eto.Forms.Panel _annotationOptions;

        private readonly Eto.Forms.DropDown _ddObjProps;
        private readonly Eto.Forms.CheckBox _cbOutputToCommon;
        private readonly Eto.Forms.CheckBox _cbHatch;
        private readonly Eto.Forms.CheckBox _cbSurface;
        private readonly Eto.Forms.CheckBox _cbAddBackground;
        private readonly Eto.Forms.CheckBox _cbTangents;
        private readonly Eto.Forms.CheckBox _cbHidden;
        private readonly Eto.Forms.CheckBox _cbSceneSilhouette;
        private readonly Eto.Forms.CheckBox _cbAddAnnotations;
        private readonly Eto.Forms.CheckBox _cbAnnDims;
        private readonly Eto.Forms.CheckBox _cbAnnText;
        private readonly Eto.Forms.CheckBox _cbAnnLeaders;
        private readonly Eto.Forms.CheckBox _cbAnnDots;
        private readonly Eto.Forms.DropDown _ddLabel;

        /// <summary>
        /// Returns a labelled separator line used as the heading of each group of options.
        /// </summary>
        private static Control SectionHeader(string text)
        {
            return new LabelSeparator { Text = text };
        }

        /// <summary>
        /// The order of steps matters: controls must exist before BuildContent places them, and the
        /// event handlers are wired before LoadDataToUi runs. Setting the loaded values therefore
        /// already fires UpdateEnabledStates, and the explicit final call covers values that did
        /// not change and so raised no event.
        /// </summary>
        public SectionDialog(RhinoDoc doc, SectionDialogData data, Plane clipPlane, bool create = false)
        {
            // Controls
            _cbInPlace = new CheckBox { Text = Localization.LocalizeString("Project in-place", 2284) };
            _cbAutoUpdate = new CheckBox { Text = Localization.LocalizeString("Auto-update", 2285) };

            _tbReference = new TextBox();
            _btnPickReference = new Button { Text = Localization.LocalizeString("Set...", 3686) };

            _ddProjection = new DropDown();
            _lblProjection = new Label { VerticalAlignment = VerticalAlignment.Center };

            _ddObjProps = new DropDown();
            _cbOutputToCommon = new CheckBox { Text = Localization.LocalizeString("Output to Clipping Drawings layer", 3687) };
            _cbHatch = new CheckBox { Text = Localization.LocalizeString("Create section hatch", 3688) };
            _cbSurface = new CheckBox { Text = Localization.LocalizeString("Create section surface", 3689) };
            _cbAddBackground = new CheckBox { Text = Localization.LocalizeString("Add background", 3690) };
            _cbTangents = new CheckBox { Text = Localization.LocalizeString("Tangents", 3691) };
            _cbHidden = new CheckBox { Text = Localization.LocalizeString("Hidden", 3692) };
            _cbSceneSilhouette = new CheckBox { Text = Localization.LocalizeString("Silhouette", 3693) };
            _cbAddAnnotations = new CheckBox { Text = Localization.LocalizeString("Add annotations", 1346), ThreeState = false };
            _cbAnnDims = new CheckBox { Text = Localization.LocalizeString("Dimensions", 1347) };
            _cbAnnText = new CheckBox { Text = Localization.LocalizeString("Text", 1348) };
            _cbAnnLeaders = new CheckBox { Text = Localization.LocalizeString("Leaders", 1349) };
            _cbAnnDots = new CheckBox { Text = Localization.LocalizeString("Dots", 1350) };

            _ddLabel = new DropDown();

            this.UseRhinoStyle();

            _doc = doc ?? throw new System.ArgumentNullException(nameof(doc));
            _data = data ?? throw new System.ArgumentNullException(nameof(data));
            _clipPlane = clipPlane;

            // The same dialog serves both creating and editing; create also adds the reference
            // point row in BuildContent.
            Title = create ? Localization.LocalizeString("Clipping Drawings", 3694) : Localization.LocalizeString("Edit Clipping Drawings", 3695);
            Padding = new Padding(10);
            Resizable = false;

            // Populate dropdowns
            _ddProjection.Items.Add(Localization.LocalizeString("Parallel and Reflected", 3696));
            _ddProjection.Items.Add(Localization.LocalizeString("Parallel", 3697));
            _ddProjection.Items.Add(Localization.LocalizeString("Perspective", 3698));
            _ddProjection.Items.Add(Localization.LocalizeString("Reflected", 1315));

            _cbAutoUpdate.ToolTip = Localization.LocalizeString("If not checked, use UpdateClippingDrawings command to update", 1017);
            _cbInPlace.ToolTip = Localization.LocalizeString("Place in true 3D location", 3700);

            // Index 2 (Use source layers) disables the Output to Clipping Drawings layer checkbox;
            // stored values are clamped to 0..2.
            _ddObjProps.Items.Add(Localization.LocalizeString("From input objects", 3701));
            _ddObjProps.Items.Add(Localization.LocalizeString("By output layers", 3702));
            _ddObjProps.Items.Add(Localization.LocalizeString("Use source layers", 3703));

            // Indices 0, 1 and 2 are translated to ShowLabel and LabelType by LabelDataToIndex and
            // ApplyIndexToLabelData.
            _ddLabel.Items.Add(Localization.LocalizeString("None", 3704));
            _ddLabel.Items.Add(Localization.LocalizeString("Dot", 3705));
            _ddLabel.Items.Add(Localization.LocalizeString("Text", 3706));

            // An empty box shows this placeholder and commits as Point3d.Unset, which
            // TryParsePointOrEmpty accepts as valid input.
            _tbReference.PlaceholderText = Localization.LocalizeString("default", 3707);
            _tbReference.ToolTip = Localization.LocalizeString("Defaults to center of clipped objects", 3708);
            _btnPickReference.Click += (_, __) => PickReferencePoint();

            _cbAddBackground.CheckedChanged += (_, __) => UpdateEnabledStates();
            _cbAddAnnotations.CheckedChanged += (_, __) => UpdateEnabledStates();
            _cbInPlace.CheckedChanged += (_, __) => UpdateEnabledStates();
            _ddProjection.SelectedIndexChanged += (_, __) => UpdateEnabledStates();
            _ddObjProps.SelectedIndexChanged += (_, __) => UpdateEnabledStates();

            // OkToClose on this view model performs the commit into _data and returns false to
            // block closing when the commit fails.
            DataContext = new SectionDialogViewModel(this);

            Content = BuildContent(create);

            LoadDataToUi();
            UpdateEnabledStates();
        }

        /// <summary>
        /// Raises the minimum size to at least the preferred layout size, rounding fractional sizes
        /// up, so the non-resizable dialog cannot clip its contents.
        /// </summary>
        protected override void OnLoadComplete(EventArgs e)
        {
            MinimumSize = Size.Max(MinimumSize, Size.Ceiling(GetPreferredSize()));
            base.OnLoadComplete(e);
        }

        /// <summary>
        /// Grows the window to the minimum computed in OnLoadComplete if it was shown smaller.
        /// </summary>
        protected override void OnShown(EventArgs e)
        {
            base.OnShown(e);
            Size = Size.Max(Size, MinimumSize);
        }

        protected override void OnClosed(EventArgs e)
        {
            base.OnClosed(e);
        }

        /// <summary>
        /// Stacks two sections: general drawing options on top, then output options with indented
        /// background and annotation sub-panels.
        /// </summary>
        private Control BuildContent(bool create = false)
        {
            var generalLayout = new TableLayout
            {
                Spacing = new Size(8, 8),
                Rows =
                {
                    FieldRow(Localization.LocalizeString("Label", 3717), _ddLabel),
                    FieldRow(Localization.LocalizeString("Properties", 3891), _ddObjProps),
                }
            };

            // The reference point row only appears when creating, but the textbox is still loaded
            // and committed in both modes, so editing keeps the stored point through its formatted
            // text.
            if (create)
            {
                generalLayout.Rows.Add(FieldRow(Localization.LocalizeString("Reference point", 4082), PointField(_tbReference, _btnPickReference)));
            }

            var topSection = new DynamicLayout
            {
                Padding = new Padding(8),
                Spacing = new Size(8, 8)
            };

            topSection.Rows.Add(new DynamicRow(SectionHeader(Localization.LocalizeString("Drawing Options", 2288))));
            topSection.Rows.Add(new DynamicRow(_cbAutoUpdate));
            topSection.Rows.Add(new DynamicRow(_cbInPlace));
            topSection.Rows.Add(new DynamicRow(_cbOutputToCommon));
            topSection.Rows.Add(new DynamicRow(generalLayout));

            // --- Background options ---
            _lblProjection.Text = Localization.LocalizeString("Projection", 4083);

            // The 20-pixel left padding indents these options under the Add background checkbox
            // that enables them.
            _backgroundOptions = new Panel
            {
                Padding = new Padding(20, 8, 0, 0),
                Content = new TableLayout
                {
                    Spacing = new Size(8, 8),
                    Rows =
                    {
                        new StackLayout
                        {
                            Orientation = Orientation.Vertical,
                            Spacing = 8,
                            Items =
                            {
                                _cbTangents,
                                _cbHidden,
                                _cbSceneSilhouette
                            }
                        },
                        new TableLayout
                        {
                            Spacing = new Size(8, 8),
                            Rows =
                            {
                                new TableRow(
                                    new TableCell(_lblProjection, false),
                                    new TableCell(_ddProjection, true)
                                )
                            }
                        }
                    }
                }
            };

            _annotationOptions = new Panel
            {
                Padding = new Padding(20, 8, 0, 0),
                Content = new StackLayout
                {
                    Orientation = Orientation.Vertical,
                    Spacing = 8,
                    Items =
                    {
                        _cbAnnDims,
                        _cbAnnText,
                        _cbAnnLeaders,
                        _cbAnnDots
                    }
                }
            };

            var middleSection = new DynamicLayout
            {
                Padding = new Padding(8, 8, 8, 0),
                Spacing = new Size(8, 8)
            };

            middleSection.Rows.Add(new DynamicRow(SectionHeader(Localization.LocalizeString("Output Options", 2289))));
            middleSection.Rows.Add(new DynamicRow(_cbHatch));
            middleSection.Rows.Add(new DynamicRow(_cbSurface));

            // Background group: checkbox above indented options
            var backgroundRow = new DynamicRow(
                new TableLayout
                {
                    Rows =
                    {
                        _cbAddBackground,
                        _backgroundOptions
                    }
                }
            );

            middleSection.Rows.Add(backgroundRow);

            var annotationRow = new DynamicRow(
                new TableLayout
                {
                    Rows =
                    {
                        _cbAddAnnotations,
                        _annotationOptions
                    }
                }
            );

            middleSection.Rows.Add(annotationRow);

            var outerLayout = new DynamicLayout
            {
                Spacing = new Size(10, 10)
            };
            outerLayout.Rows.Add(new DynamicRow(topSection));
            outerLayout.Rows.Add(new DynamicRow(middleSection));

            return outerLayout;
        }

        /// <summary>
        /// The label cell does not scale and the control cell does, so dropdowns and point fields
        /// take the remaining width.
        /// </summary>
        private static TableRow FieldRow(string labelText, Control control)
        {
            var label = new Label
            {
                Text = labelText,
                VerticalAlignment = VerticalAlignment.Center
            };

            return new TableRow(
                new TableCell(label, false),
                new TableCell(control, true));
        }

        /// <summary>
        /// The textbox stretches and the button keeps a fixed size.
        /// </summary>
        private static Control PointField(TextBox tb, Button btn)
        {
            // Stretch the textbox; fixed-size button.
            return new StackLayout
            {
                Orientation = Orientation.Horizontal,
                Spacing = 8,
                Items =
                {
                    new StackLayoutItem(tb, true),
                    new StackLayoutItem(btn, false)
                }
            };
        }

        /// <summary>
        /// Out-of-range stored indices are clamped rather than rejected; for example, a stored
        /// Projection of 7 selects index 3 (Reflected) and -1 selects index 0.
        /// </summary>
        private void LoadDataToUi()
        {
            _cbInPlace.Checked = _data.InPlace;
            _cbAutoUpdate.Checked = _data.AutoUpdate;

            // An unset point formats as an empty string, so the placeholder shows.
            _tbReference.Text = FormatPoint(_data.ReferencePoint);

            _ddProjection.SelectedIndex = ClampIndex(_data.Projection, 0, 3);

            _cbOutputToCommon.Checked = _data.OutputToCommon;

            _ddObjProps.SelectedIndex = ClampIndex(_data.ObjectProperties, 0, 2);

            _cbHatch.Checked = _data.CreateSectionHatch;
            _cbSurface.Checked = _data.CreateSectionSurface;

            _cbAddBackground.Checked = _data.AddBackground;
            _cbTangents.Checked = _data.BackgroundTangents;
            _cbHidden.Checked = _data.BackgroundHidden;
            _cbSceneSilhouette.Checked = _data.BackgroundSceneSilhouette;

            _cbAddAnnotations.Checked = _data.AddAnnotations;
            // AnnotationTypes is a bit mask: 1 dimensions, 2 text, 4 dots, 8 leaders. Dots use 4
            // and leaders 8, which differs from the on-screen order.
            _cbAnnDims.Checked = (_data.AnnotationTypes & 1) != 0;
            _cbAnnText.Checked = (_data.AnnotationTypes & 2) != 0;
            _cbAnnDots.Checked = (_data.AnnotationTypes & 4) != 0;
            _cbAnnLeaders.Checked = (_data.AnnotationTypes & 8) != 0;

            // Dropdown: None / Dot / Text
            _ddLabel.SelectedIndex = LabelDataToIndex(_data.ShowLabel, _data.LabelType);
        }

        /// <summary>
        /// Every field is written to _data even when the reference point fails to parse. In that
        /// case ReferencePoint is set to Point3d.Unset and the method returns false with the
        /// message in error.
        /// </summary>
        private bool TryCommitUiToData(out string error)
        {
            error = null;

            _data.InPlace = _cbInPlace.Checked ?? false;
            _data.AutoUpdate = _cbAutoUpdate.Checked ?? false;

            // Re-parsing the text means a point chosen with the picker is committed as its
            // six-decimal text form. For example, an X of 1.23456789 becomes 1.234568.
            if (!TryParsePointOrEmpty(_tbReference.Text, out Point3d pt))
            {
                error = "Reference point is not a valid point. Use x,y,z (e.g. 10,0,5).";
            }
            _data.ReferencePoint = pt;

            _data.Projection = ClampIndex(_ddProjection.SelectedIndex, 0, 3);
            _data.ObjectProperties = ClampIndex(_ddObjProps.SelectedIndex, 0, 2);
            _data.OutputToCommon = _cbOutputToCommon.Checked ?? false;

            _data.CreateSectionHatch = _cbHatch.Checked ?? false;
            _data.CreateSectionSurface = _cbSurface.Checked ?? false;

            _data.AddBackground = _cbAddBackground.Checked ?? false;
            _data.BackgroundTangents = _cbTangents.Checked ?? false;
            _data.BackgroundHidden = _cbHidden.Checked ?? false;
            _data.BackgroundSceneSilhouette = _cbSceneSilhouette.Checked ?? false;

            _data.AddAnnotations = _cbAddAnnotations.Checked ?? false;
            // Combines the checkboxes into the same bit mask LoadDataToUi reads. For example,
            // Dimensions plus Leaders gives 1 | 8 = 9. A disabled checkbox still contributes its
            // checked state.
            _data.AnnotationTypes =
                (_cbAnnDims.Checked == true ? 1 : 0) |
                (_cbAnnText.Checked == true ? 2 : 0) |
                (_cbAnnDots.Checked == true ? 4 : 0) |
                (_cbAnnLeaders.Checked == true ? 8 : 0);

            // A selection of -1 falls into the default case and turns the label off.
            ApplyIndexToLabelData(_ddLabel.SelectedIndex, _data);

            return error == null;
        }

        /// <summary>
        /// Only enables and disables controls and never changes their checked state or selection,
        /// so options hidden by a parent still keep and commit their values.
        /// </summary>
        private void UpdateEnabledStates()
        {
            // Index 2 is the Perspective item in the projection dropdown.
            var isWindow = _ddProjection.SelectedIndex == 2;
            var bg = _cbAddBackground.Checked ?? false;

            _cbTangents.Enabled = bg;
            _cbHidden.Enabled = bg;
            _cbSceneSilhouette.Enabled = bg;
            _ddProjection.Enabled = bg;
            _lblProjection.Enabled = bg;

            // annotations not allowed with a perspective background
            var annAllowed = !(bg && isWindow);
            _cbAddAnnotations.Enabled = annAllowed;

            // Sub-options need both an allowed and a checked Add annotations box.
            var annOn = annAllowed && _cbAddAnnotations.Checked == true;
            _cbAnnDims.Enabled = annOn;
            _cbAnnText.Enabled = annOn;
            _cbAnnLeaders.Enabled = annOn;
            _cbAnnDots.Enabled = annOn;

            // Output to the common layer is unavailable when objects take their properties from
            // source layers (index 2).
            _cbOutputToCommon.Enabled = _ddObjProps.SelectedIndex != 2;
        }

        /// <summary>
        /// Runs an interactive point pick in the Rhino view through PushPickButton. A line
        /// rubber-bands from the current reference point.
        /// </summary>
        private void PickReferencePoint()
        {
            this.PushPickButton(delegate (object s, EventArgs e)
            {
                using (var gp = new GetPoint())
                {
                    gp.SetBasePoint(_data.ReferencePoint, true);
                    gp.SetCommandPrompt(Localization.LocalizeString("Reference point", 3718));
                    gp.DrawLineFromPoint(_data.ReferencePoint, true);
                    gp.Get();
                    if (gp.CommandResult() == Result.Success)
                    {
                        Point3d pt = gp.Point();
                        if (pt.IsValid)
                        {
                            // The data is updated immediately and the textbox is refreshed through
                            // Application.Invoke on the UI thread. The commit on OK then re-parses
                            // that text and writes the point again.
                            _data.ReferencePoint = pt;
                            Eto.Forms.Application.Instance.Invoke(() => _tbReference.Text = FormatPoint(pt));
                        }
                    }
                }
            });
        }

        /// <summary>
        /// Invariant culture keeps the decimal separator a period, so the comma can separate
        /// coordinates. "0.######" drops trailing zeros, for example (10, 0, 5.5) becomes
        /// "10,0,5.5".
        /// </summary>
        private static string FormatPoint(Point3d pt)
        {
            if (!pt.IsValid) return string.Empty;
            return string.Format(CultureInfo.InvariantCulture, "{0:0.######},{1:0.######},{2:0.######}", pt.X, pt.Y, pt.Z);
        }

        /// <summary>
        /// When showLabel is false the result is 0 whatever labelType holds. Otherwise a labelType
        /// of 1 gives index 2 and any other value, such as 0 or 5, gives index 1.
        /// </summary>
        private static int LabelDataToIndex(bool showLabel, int labelType)
        {
            if (!showLabel) return 0;
            // labelType: 1 => Text, otherwise Dot
            return labelType == 1 ? 2 : 1;
        }

        /// <summary>
        /// Reverses LabelDataToIndex. For None and out-of-range indices, LabelType keeps its
        /// previous value and only ShowLabel is cleared.
        /// </summary>
        private static void ApplyIndexToLabelData(int index, SectionDialogData data)
        {
            switch (index)
            {
                case 0: // None
                    data.ShowLabel = false;
                    break;
                case 1: // Dot
                    data.ShowLabel = true;
                    data.LabelType = 0;
                    break;
                case 2: // Text
                    data.ShowLabel = true;
                    data.LabelType = 1;
                    break;
                default:
                    data.ShowLabel = false;
                    break;
            }
        }

        /// <summary>
        /// Returns true for empty or whitespace input with pt set to Point3d.Unset. This lets a
        /// blank box mean the default reference rather than an error.
        /// </summary>
        private static bool TryParsePointOrEmpty(string s, out Point3d pt)
        {
            s = (s ?? string.Empty).Trim();
            if (string.IsNullOrWhiteSpace(s))
            {
                pt = Point3d.Unset;
                return true; // empty means "use default center"
            }

            // Commas, spaces and tabs all separate values, and empty entries are dropped. So "10,
            // 0, 5" and "10 0 5" both give three parts, while "1,2" and "1,2,3,4" fail the count
            // check.
            var parts = s.Split(new[] { ',', ' ', '\t' }, StringSplitOptions.RemoveEmptyEntries);
            if (parts.Length != 3)
            {
                pt = Point3d.Unset;
                return false;
            }

            // NumberStyles.Float accepts a sign, decimals and exponents such as 1e3, using the
            // invariant period as the decimal mark.
            if (!double.TryParse(parts[0], NumberStyles.Float, CultureInfo.InvariantCulture, out double x) ||
                !double.TryParse(parts[1], NumberStyles.Float, CultureInfo.InvariantCulture, out double y) ||
                !double.TryParse(parts[2], NumberStyles.Float, CultureInfo.InvariantCulture, out double z))
            {
                pt = Point3d.Unset;
                return false;
            }

            pt = new Point3d(x, y, z);
            // Text that parses to a value such as NaN produces an invalid point, so the method
            // returns false.
            return pt.IsValid;
        }

        /// <summary>
        /// Forces v into [min, max]; for example, ClampIndex(-1, 0, 3) returns 0 and ClampIndex(9,
        /// 0, 2) returns 2.
        /// </summary>
        private static int ClampIndex(int v, int min, int max)
        {
            return Math.Min(Math.Max(v, min), max);
        }

        /// <summary>
        /// ViewModel that validates and commits the input when the dialog is confirmed.
        /// </summary>
        private sealed class SectionDialogViewModel : ViewModel
        {
            /// <summary>
            /// The owning dialog, whose private commit method this view model calls.
            /// </summary>
            private readonly SectionDialog _dlg;

            public SectionDialogViewModel(SectionDialog dlg) { _dlg = dlg; }

            /// <summary>
            /// By the time the error box appears, all other fields have already been written to the
            /// data. Returning false keeps the dialog open so the user can correct the point text.
            /// </summary>
            public override bool OkToClose(object parent)
            {
                if (!_dlg.TryCommitUiToData(out string err))
                {
                    // The message box is parented to the dialog so it appears over it.
                    Eto.Forms.MessageBox.Show(_dlg,
                        err,
                        Localization.LocalizeString("Invalid input", 3711),
                        Eto.Forms.MessageBoxButtons.OK,
                        Eto.Forms.MessageBoxType.Error);
                    return false;
                }
                return true;
            }
        }
    }
}
