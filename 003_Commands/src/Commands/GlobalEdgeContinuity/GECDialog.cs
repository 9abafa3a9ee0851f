/*
 * Builds and runs the floating window for the Global Edge Continuity command. It creates a
 * GlobalEdgeContinuityViewModel as its DataContext, a results grid of evaluated edges, and an
 * EvalDotsConduit that draws the evaluation in the document views. Control edits reach the view
 * model through bindings and change handlers, which then call RefreshData, UpdateData or
 * TotalInvalidate to recompute and redraw. Grid selection and view model selection are kept in
 * step in both directions, and two flags, _restoringGridSelection and _selectionFromGrid, stop
 * each side from re-triggering the other. On closing, the window detaches events, unregisters from
 * GECDataBridge, clears the dots and saves the settings profiles.
 */
using Commands.Draw;
using Eto.Drawing;
using Eto.Forms;
using Rhino;
using Rhino.Geometry;
using Rhino.Runtime;
using Rhino.UI;
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Globalization;
using System.Linq;
using Commands.Conduit;
using Rhino.UI.Controls;
using Rhino.UI.Internal;
using Rhino.Resources;

namespace Commands.Commands.GlobalEdgeContinuity
{
    /// <summary>
    /// Window for the Global Edge Continuity command.
    /// </summary>
    internal class GECDialog : Form
    {
        /// <summary>
        /// Holds every section below the top button row. The analysis display toggle hides it and
        /// shrinks the window to 75 pixels high; that toggle or Restore Defaults shows it again at
        /// 600 pixels.
        /// </summary>
        Panel mainContentPanel;

        /// <summary>
        /// Null until the constructor assigns the DataContext, so any code that reads ViewModel,
        /// including the bindings made in InitLayout, has to run after that assignment.
        /// </summary>
        internal GlobalEdgeContinuityViewModel ViewModel => DataContext as GlobalEdgeContinuityViewModel;

        private ConduitItems _selectedOption;

        /// <summary>
        /// Every ConduitItems value in declaration order. A segment's index in displayOptions
        /// equals the value's index here, which is how the selected segment maps to
        /// ViewModel.labelsOrGraph and back.
        /// </summary>
        private readonly List<ConduitItems> _displayOptionsList = Enum.GetValues(typeof(ConduitItems)).Cast<ConduitItems>().ToList();
        private SegmentedButton displayOptions = new SegmentedButton();
        
        Rhino.RhinoDoc Doc { get; }

        internal EvalDotsConduit Conduit { get; }

        /// <summary>
        /// Setting a new value also moves the segmented button to the matching segment. The
        /// equality checks skip both steps when nothing changed, so repeating the same value sets
        /// no index. A value missing from the list gives IndexOf a result of -1.
        /// </summary>
        public ConduitItems SelectedOption
        {
            get => _selectedOption;
            set
            {
                if (_selectedOption != value)
                {
                    _selectedOption = value;
                    var idx = _displayOptionsList.IndexOf(value);
                    if (displayOptions.SelectedIndex != idx)
                        displayOptions.SelectedIndex = idx;
                }
            }
        }

        private ContinuityType _selectedContinuity;

        /// <summary>
        /// Wraps a colour swatch so it can take keyboard focus and gives it platform dependent
        /// padding: 2 pixels horizontally and vertically on macOS, 2 horizontally and 0 vertically
        /// elsewhere.
        /// </summary>
        private Panel colorPanel(TabPanels.Controls.ColorDrawable colorDrawable)
        {
            colorDrawable.CanFocus = true;
            return new Panel
            {
                Content = colorDrawable,
                Padding = HostUtils.RunningOnOSX
                    ? new Padding(2, 2)
                    : new Padding(2, 0)
            };
        }

        /// <summary>
        /// Every ContinuityType value in declaration order, including None. The selected index of
        /// continuityOptions is looked up in this list, and ViewModel.DotMode is looked up here to
        /// choose which segment to select.
        /// </summary>
        private readonly List<ContinuityType> _continuityOptionsList = Enum.GetValues(typeof(ContinuityType)).Cast<ContinuityType>().ToList();
        private SegmentedButton continuityOptions = new SegmentedButton();

        /// <summary>
        /// Follows the same pattern as SelectedOption. A changed value is stored, and
        /// continuityOptions is moved to that value's index in _continuityOptionsList, but only
        /// when the index differs from the current one.
        /// </summary>
        public ContinuityType SelectedContinuity
        {
            get => _selectedContinuity;
            set
            {
                if (_selectedContinuity != value)
                {
                    _selectedContinuity = value;
                    var idx = _continuityOptionsList.IndexOf(value);
                    if (continuityOptions.SelectedIndex != idx)
                        continuityOptions.SelectedIndex = idx;
                }
            }
        }

        /// <summary>
        /// Order matters here. The view model becomes the DataContext before InitLayout, so
        /// bindings and direct ViewModel reads have a target. InitInvalidations runs after
        /// InitLayout because it walks the controls created there, and GridInit needs the EdgeGrid
        /// that InitLayout creates. The conduit is built last, from the loaded view model, and
        /// starts enabled only if ConduitVisible is true.
        /// </summary>
        public GECDialog(Rhino.RhinoDoc doc)
        {
            Title = Localization.LocalizeString("Global Edge Continuity", 2823);
            Doc = doc;
            Height = 600;
            Width = 330;

            // The minimum height of 75 matches the collapsed height used when the analysis toggle
            // hides the main content, so the window can shrink down to the button row alone.
            MinimumSize = new Size(330, 75);

            Minimizable = false;
            Maximizable = false;

            // The view model receives a reference to this dialog as well as to the document.
            DataContext = new GlobalEdgeContinuityViewModel(doc, this);

            // When selection changes, refresh the data
            ViewModel.PropertyChanged += (s, e) =>
            {
                // When the current dot indices change because the user picked rows in the grid,
                // only a redraw is done; a change from anywhere else calls UpdateData.
                // EdgeGridSelectedRowsChanged sets _selectionFromGrid for the duration of its
                // call, and that flag makes the choice, so a grid pick is never followed by
                // UpdateData here.
                if (e.PropertyName == nameof(ViewModel.CurrentDotIndices))
                {
                    if (_selectionFromGrid)
                        ViewModel.Doc.Views.Redraw();
                    else
                        ViewModel.UpdateData();
                }
            };

            // Gives the view model the same zoom routine that a single grid selection uses, so it
            // can frame a dot in the active viewport.
            ViewModel.ZoomToSelectedDot = ZoomToSphere;

            this.UseRhinoStyle();
            Style = Rhino.UI.Panels.EtoPanelStyleName;

            InitLayout(doc);

            InitInvalidations(doc);

            GridInit(doc);

            ShowInTaskbar = false;

            // Register guid events
            ViewModel.CreateEvents();

            // Register for future adds and Doc switches. Subscribes here.
            GECDataBridge.Instance.ViewModel = ViewModel;

            // Check if evaluation is running
            // GetData() and UpdateData() are the true init of the tool

            if (GECDataBridge.Instance.Provider == null)
            {
                // When GECDataBridge has no provider, the dialog loads and evaluates the data
                // itself, GetData first and then UpdateData. With a provider set, this step is
                // skipped here.
                ViewModel.GetData();
                ViewModel.UpdateData();
            }

            // Created after the data load above, so it starts from whatever evaluation dots the
            // view model holds. Enabled mirrors ConduitVisible; the toggle's MouseUp handler
            // updates it later, and OnClosing sets it to false.
            Conduit = new EvalDotsConduit(Doc, ViewModel);
            Conduit.Enabled = ViewModel.ConduitVisible;

        }

        /// <summary>
        /// Subscribes TotalInvalidate to every check box, radio button list and unit parsing
        /// numeric stepper found among the form's child controls. Any edit to them then redraws the
        /// views, re-runs UpdateData and repaints the form. It only finds controls already placed
        /// in Content, which is why the constructor calls it after InitLayout. Steppers found here
        /// get this handler in addition to their own ValueChanged handlers.
        /// </summary>
        private void InitInvalidations(Rhino.RhinoDoc Doc)
        {
            foreach (Control child in Children.OfType<CheckBox>())
            {
                if (child is CheckBox checkbox)
                    checkbox.CheckedChanged += TotalInvalidate;
            }

            foreach (Control child in Children.OfType<RadioButtonList>())
            {
                if (child is RadioButtonList radioButtonList)
                    radioButtonList.SelectedIndexChanged += TotalInvalidate;
            }

            foreach (Control child in Children.OfType<NumericUpDownWithUnitParsing>())
            {
                if (child is NumericUpDownWithUnitParsing numericUpDown)
                    numericUpDown.ValueChanged += TotalInvalidate;
            }
        }

        /// <summary>
        /// Performs a full refresh in three steps: redraw the document views, recompute through
        /// UpdateData, then invalidate this form and its children so they repaint. The optional
        /// parameters let it be attached directly as an event handler and also be called with no
        /// arguments.
        /// </summary>
        internal void TotalInvalidate(object s = null, EventArgs e = null)
        {
            ViewModel.Doc.Views.Redraw();
            ViewModel.UpdateData();
            Invalidate(true);
        }

        internal GridView EdgeGrid { get; set; }

        private void InitLayout(Rhino.RhinoDoc Doc)
        {
            // Created before the layout because the results section places it in its last row;
            // GridInit later attaches its header click and selection handlers. Multiple selection
            // is allowed, and EdgeGridSelectedRowsChanged treats one selected row differently from
            // several.
            EdgeGrid = new GridView()
            {
                Border = BorderType.Bezel,
                AllowColumnReordering = true,
                AllowMultipleSelection = true
            };

            #region layout content and buttons

            // Shared ShowBorder value for every stepper built below.
            bool background = true;

            // The add, remove and remove all buttons run the view model's commands directly, so
            // their action lives in those command objects rather than in this form.
            ImageButton buttonAdd = new ImageButton(ResourceIds.PlusCircleSvg, ResourceIds.PlusCircleGraySvg,Localization.LocalizeString("Add Selected Objects", 2824))
            {
                Command = ViewModel.AddObjectsCommand,
                CanFocus = true
            };

            ImageButton buttonRemove = new ImageButton(ResourceIds.RemoveObjectsSvg, ResourceIds.RemoveObjectsGraySvg, Localization.LocalizeString("Remove Selected Objects", 2825))
            {
                Command = ViewModel.RemoveObjectsCommand,
                CanFocus = true
            };

            ImageButton buttonRemoveAll = new ImageButton(ResourceIds.Svg_namedItemDeleteHotSvg, ResourceIds.Svg_namedItemDeleteGraySvg, Localization.LocalizeString("Remove All Objects", 1494))
            {
                Command = ViewModel.RemoveAllObjectsCommand,
                CanFocus = true
            };

            ImageButton buttonRestoreDef = new ImageButton(ResourceIds.Svg_namedItemRestoreHotSvg, ResourceIds.Svg_namedItemRestoreGraySvg, Localization.LocalizeString("Restore Defaults", 2827));

            // Resets the profile, then rebuilds the visible state from it. The main content is
            // shown at the full 600 pixel height even if the analysis toggle had collapsed it.
            // Both segmented buttons move to the restored labelsOrGraph and DotMode values, and
            // TotalInvalidate redraws and recomputes.
            buttonRestoreDef.Click += (s, e) =>
            {
                // Reset all profile settings to factory defaults
                ViewModel.ResetProfileToDefault();

                // Refresh display settings and evaluation settings sections
                mainContentPanel.Visible = true;
                Height = 600;

                displayOptions.SelectedIndex = _displayOptionsList.IndexOf(ViewModel.labelsOrGraph);
                continuityOptions.SelectedIndex = _continuityOptionsList.IndexOf(ViewModel.DotMode);
                TotalInvalidate();
            };

            // Enabled follows the view model's CanRestoreDefaults through the DataContext binding.
            buttonRestoreDef.BindDataContext(b => b.Enabled, (GlobalEdgeContinuityViewModel m) => m.CanRestoreDefaults);
            buttonRestoreDef.CanFocus = true;

            ImageButton buttonHelp = new ImageButton(ResourceIds.Svg_namedItemHelpSvg, Localization.LocalizeString("Help", 2828))
            {
                CanFocus = true
            };

            buttonHelp.Click += (_, _) =>
            {
                RhinoHelp.Show("commands/globaledgecontinuity.htm");
            };

            RhinoButtonRow buttonRow = new RhinoButtonRow()
            {
                Items =
                {
                    buttonAdd,
                    buttonRemove,
                    buttonRemoveAll,
                    buttonRestoreDef,
                    buttonHelp
                }
            };

            // Controls how tightly ZoomToSphere frames a selected edge. The range is 0 to 20 in
            // steps of 1. The value is two-way bound to ZoomLevel and also handled in
            // ZoomLevel_PropertyChanged, which zooms right away when exactly one dot is selected.
            Rhino.UI.Controls.Slider ZoomSlider = new Rhino.UI.Controls.Slider(this)
            {
                Increment = 1,
                DisplayRange = false,
                Height = 12,
                Width = 100,
                BallMarker = true,
                DrawBarColor = false,
                ShowSettings = false
            };

            ZoomSlider.SetMinMax(0, 20);

            ZoomSlider.BindDataContext<Rhino.UI.Controls.Slider, GlobalEdgeContinuityViewModel, double?>(c => c.Value1, m => m.ZoomLevel, DualBindingMode.TwoWay);
            ZoomSlider.PropertyChanged += ZoomLevel_PropertyChanged;

            SecondaryLabel Tolerance = new SecondaryLabel(Localization.LocalizeString("Tolerance", 2829));
            SecondaryLabel Filter = new SecondaryLabel(Localization.LocalizeString("Filter", 2830));

            // Icons for the tolerance table header and the G0 filter warning, each requested at 12
            // by 12.
            var goodIcon = Rhino.Resources.Assets.Rhino.Eto.Icons.TryGet(ResourceIds.CheckPassSvg, new Size(12, 12));
            var failIcon = Rhino.Resources.Assets.Rhino.Eto.Icons.TryGet(ResourceIds.CheckFailSvg, new Size(12, 12));
            var warningIcon = Rhino.Resources.Assets.Rhino.Eto.Icons.TryGet(ResourceIds.Svg_WarningSvg, new Size(12, 12));
            int textboxSize = 80;

            // Textdot stepper
            var textdotHeightStepper = new NumericUpDownWithUnitParsing(decimalPt: true) { DecimalPlaces = 0, Increment = 1 };
            textdotHeightStepper.ShowBorder = background;
            textdotHeightStepper.Width = textboxSize;
            textdotHeightStepper.BindConditionallyEnabled(s => s.Value, ViewModel, m => m.TextDotHeight);
            textdotHeightStepper.ValueChanged += (sender, e) =>
            {

                // Clamps the text dot height to the range 8 to 15. For example, typing 20 sets the
                // value back to 15; that assignment raises ValueChanged once more, and the second
                // pass passes both checks.
                if (textdotHeightStepper.Value < 8) textdotHeightStepper.Value = 8;
                if (textdotHeightStepper.Value > 15) textdotHeightStepper.Value = 15;
            };

            var conduitToggle = new Rhino.UI.Controls.ToggleSwitch();
            conduitToggle.ToolTip = Localization.LocalizeString("Toggle Analysis Display", 3628);
            conduitToggle.IsOn = true;
            conduitToggle.Bind(c => c.IsOn, ViewModel, m => m.ConduitVisible);
            // Runs on mouse up and reads ConduitVisible, which the binding keeps in step with
            // IsOn. It copies that value to the conduit and marks every dot's UIDot invisible when
            // the conduit is off. It then shows or hides the main content, sets the window height
            // to 600 or 75, and calls a full refresh.
            conduitToggle.MouseUp += (_, e) =>
            {
                Conduit.Enabled = ViewModel.ConduitVisible;

                // Reset toggledDot visibility
                if (!Conduit.Enabled)
                {
                    foreach (EvalDot dot in ViewModel.EvaluationDots)
                    {
                        dot.UIDot.Visible = false;
                    }
                }

                mainContentPanel.Visible = conduitToggle.IsOn;
                Height = conduitToggle.IsOn ? 600 : 75;

                TotalInvalidate();
            };

            displayOptions.SelectionMode = SegmentedSelectionMode.Single;
            // Adds one 95 pixel wide segment per ConduitItems value, labelled with
            // ToFriendlyString, in the same order as _displayOptionsList so indexes line up.
            foreach (var displayOption in _displayOptionsList)
            {
                displayOptions.Items.Add(new ButtonSegmentedItem
                {
                    Width = 95,
                    Text = displayOption.ToFriendlyString()
                });
            }
            // Selects the segment for the current labelsOrGraph before the change handler is
            // attached further down, so this initial selection does not write back to the view
            // model.
            var currentDisplayIndex = _displayOptionsList.IndexOf(ViewModel.labelsOrGraph);
            displayOptions.SelectedIndex = currentDisplayIndex;

            // Maps the selected segment back to a ConduitItems value. An index outside the list,
            // such as -1 when nothing is selected, is ignored. Only a real change is written to
            // labelsOrGraph, and it is followed by a view redraw alone, without UpdateData.
            Action<object, EventArgs> updateLabelsOrGraphOption = (o, a) =>
            {
                int selectedIndex = displayOptions.SelectedIndex;
                if (selectedIndex >= 0 && selectedIndex < _displayOptionsList.Count)
                {
                    ConduitItems newStatus = _displayOptionsList[selectedIndex];
                    if (!Equals(ViewModel.labelsOrGraph, newStatus))
                    {
                        ViewModel.labelsOrGraph = newStatus;
                        ViewModel.Doc.Views.Redraw();
                    }
                }
            };

            displayOptions.SelectedIndexChanged += (o, a) => updateLabelsOrGraphOption(o, a);


            // Display section
            var displaySection = new Rhino.UI.Controls.ExpanderHeader
            {
                ContentIndent = 0
            };

            // A single centred row: the null cells on each side take the spare width, so the
            // segmented button stays in the middle.
            displaySection.ContentPanel.Content = new TableLayout
            {
                Padding = RhinoLayout.Padding(RhinoLayout.PaddingType.Tab),
                Spacing = RhinoLayout.Spacing(),
                Rows =
                {
                    new TableRow
                    {
                        Cells =
                        {
                            null,
                            displayOptions,
                            null
                        }
                    },
                }
            };
            displaySection.UseLargeText = false;
            displaySection.Expanded = true;
            displaySection.Collapsible = false;
            displaySection.SetHeaderContent(Localization.LocalizeString("Display", 2833));

            continuityOptions.SelectionMode = SegmentedSelectionMode.Single;
            foreach (var continuityOption in _continuityOptionsList)
            {
                // ContinuityType.None is not offered as a segment.
                if (continuityOption == ContinuityType.None)
                    continue;
                continuityOptions.Items.Add(new ButtonSegmentedItem
                {
                    Width = 95,
                    Text = continuityOption.ToString()
                });
            }
            // The initial selection comes from DotMode and is set before the change handler is
            // attached below, so it does not write back to the view model.
            continuityOptions.SelectedIndex = _continuityOptionsList.IndexOf(ViewModel.DotMode);

            // Unlike the display option handler above, which only redraws, a real change of
            // DotMode here calls TotalInvalidate, so UpdateData runs again for the new continuity
            // type.
            Action<object, EventArgs> updateContinuityOption = (o, a) =>
            {
                int selectedIndex = continuityOptions.SelectedIndex;
                if (selectedIndex >= 0 && selectedIndex < _continuityOptionsList.Count)
                {
                    ContinuityType newContinuity = _continuityOptionsList[selectedIndex];
                    if (!Equals(ViewModel.DotMode, newContinuity))
                    {
                        ViewModel.DotMode = newContinuity;
                        TotalInvalidate();
                    }
                }
            };

            continuityOptions.SelectedIndexChanged += (o, a) => updateContinuityOption(o, a);

            // Listen for external changes to DotMode or labelsOrGraph and update all controls
            ViewModel.PropertyChanged += (o, a) =>
            {
                // Keeps both segmented buttons in step when DotMode or labelsOrGraph is changed
                // outside this form, for example by Restore Defaults. Setting SelectedIndex fires
                // SelectedIndexChanged, and the handlers above write back only when the mapped
                // value differs from the view model's.
                if (a.PropertyName.Equals(nameof(ViewModel.DotMode)))
                {
                    continuityOptions.SelectedIndex = _continuityOptionsList.IndexOf(ViewModel.DotMode);
                }
                else if (a.PropertyName.Equals(nameof(ViewModel.labelsOrGraph)))
                {
                    displayOptions.SelectedIndex = _displayOptionsList.IndexOf(ViewModel.labelsOrGraph);
                }
            };


            // Evaluate section
            var evaluateSection = new Rhino.UI.Controls.ExpanderHeader
            {
                ContentIndent = 0
            };

            // Uses the same centred single-row layout as the display section, here holding the
            // continuity segments.
            evaluateSection.ContentPanel.Content = new TableLayout
            {
                Padding = RhinoLayout.Padding(RhinoLayout.PaddingType.Tab),
                Spacing = RhinoLayout.Spacing(),
                Rows =
                {
                    new TableRow
                    {
                        Cells =
                        {
                            null,
                            continuityOptions,
                            null
                        }
                    },
                }
            };
            evaluateSection.UseLargeText = false;
            evaluateSection.Expanded = true;
            evaluateSection.Collapsible = false;
            evaluateSection.SetHeaderContent(Localization.LocalizeString("Evaluate", 2834));

            // Graph scale stepper
            var graphScaleStepper = new NumericUpDownWithUnitParsing(decimalPt: true) { DecimalPlaces = 2, MinValue = 0.01, MaxValue = 2000000, Increment = 0.1 };
            graphScaleStepper.ShowBorder = background;
            graphScaleStepper.Width = textboxSize;
            graphScaleStepper.BindConditionallyEnabled(g => g.Value, ViewModel, m => m.GraphScale);
            graphScaleStepper.ValueChanged += (s, e) =>
            {
                // Keeps the step at one tenth of the current value, so arrow steps scale with the
                // magnitude. At 5 the increment becomes 0.5, and at 0.2 it becomes 0.02. The 0.01
                // minimum keeps the step above zero, at 0.001 or more.
                graphScaleStepper.Increment = graphScaleStepper.Value / 10;
            };


            // Number of Samples
            var sampleCountStepper = new NumericUpDownWithUnitParsing(decimalPt: true) { Increment = 10, DecimalPlaces = 0 };
            sampleCountStepper.ShowBorder = background;
            sampleCountStepper.Width = textboxSize;
            // With this update mode, the value is taken when focus leaves the box or Enter is
            // pressed. The handler below and its RefreshData call therefore follow a finished
            // entry rather than each keystroke.
            sampleCountStepper.ValueUpdateMode = NumericUpDownWithUnitParsingUpdateMode.LostFocusOrEnterPressed;
            sampleCountStepper.BindConditionallyEnabled(s => s.Value, ViewModel, m => m.Samples);

            sampleCountStepper.ValueChanged += (s, e) =>
            {
                // Clamps the value to 10 to 500 and rounds it down to a multiple of 10, then asks
                // the view model to refresh its data. For example, 137 becomes 130, 5 becomes 10
                // and 734 becomes 500. Each correcting assignment raises ValueChanged again, and
                // the last pass finds nothing left to change.
                if (sampleCountStepper.Value < 10) sampleCountStepper.Value = 10;
                if (sampleCountStepper.Value > 500) sampleCountStepper.Value = 500;
                if (sampleCountStepper.Value % 10 != 0) sampleCountStepper.Value -= sampleCountStepper.Value % 10;

                ViewModel.RefreshData();
            };

            // Wire Thickness
            var wireThicknessStepper = new NumericUpDownWithUnitParsing(decimalPt: true){DecimalPlaces = 0, MinValue = 1, MaxValue = 8, Increment = 1};
            
            wireThicknessStepper.ShowBorder = background;
            wireThicknessStepper.Width = textboxSize;
            // Whole values from 1 to 8, bound to WireThickness. There is no handler of its own, so
            // a change reaches the display through the binding and the TotalInvalidate
            // subscription from InitInvalidations.
            wireThicknessStepper.BindConditionallyEnabled(g => g.Value, ViewModel, m => m.WireThickness);

            // ----------- Labels for stepper controls ------------
            var sampleCountLabelEvaluation = new SecondaryLabel(Localization.LocalizeString("Sample Count", 2836));
            var textDotHeightLabelEvaluation = new SecondaryLabel(Localization.LocalizeString("Textdot Size", 2837));

            // Evaluation Option: Graphing Scale
            var graphScaleLabelEvaluation = new SecondaryLabel(Localization.LocalizeString("Graph Scale", 2835));

            // Evaluation Option: Wire Thickness
            var wireThicknessLabelEvaluation = new SecondaryLabel(Localization.LocalizeString("Wire Thickness", 2838));


            // ================ Display Settings Section ===============

            var displaySettingsHeader = new Rhino.UI.Controls.ExpanderHeader();
            // Four label and stepper rows; the null middle cell takes the spare width, so labels
            // sit on the left and steppers on the right.
            displaySettingsHeader.ContentPanel.Content = new TableLayout
            {
                Padding = RhinoLayout.Padding(RhinoLayout.PaddingType.Tab),
                Spacing = RhinoLayout.Spacing(),
                Rows =
                {
                    new TableRow
                    {
                        Cells =
                        {
                            graphScaleLabelEvaluation,
                            null,
                            graphScaleStepper
                        }
                    },
                    new TableRow
                    {
                        Cells =
                        {
                            sampleCountLabelEvaluation,
                            null,
                            sampleCountStepper
                        }
                    },
                    new TableRow
                    {
                        Cells =
                        {
                            textDotHeightLabelEvaluation,
                            null,
                            textdotHeightStepper
                        }
                    },
                    new TableRow
                    {
                        Cells =
                        {
                            wireThicknessLabelEvaluation,
                            null,
                            wireThicknessStepper
                        }
                    }
                }
            };
            displaySettingsHeader.UseLargeText = false;
            // The expansion state is read from the view model here and written back by the handler
            // below on every change, so the section opens as it was last left while the view model
            // keeps that value.
            displaySettingsHeader.Expanded = ViewModel.DisplaySettingsExpanded;
            displaySettingsHeader.SetHeaderContent(Localization.LocalizeString("Display Settings", 2839));
            displaySettingsHeader.ExpandedChanged += (s, e) =>
            {
                ViewModel.DisplaySettingsExpanded = displaySettingsHeader.Expanded;
            };

            // ================= Evaluation Settings Section ===========

            // Evaluation Option: Distance

            var G0MinStepper = new NumericUpDownWithUnitParsing(decimalPt: true) { DecimalPlaces = 4, MinValue = 0.0, MaxValue = 100.0, Increment = 0.0001 };
            G0MinStepper.ShowBorder = background;
            G0MinStepper.Width = textboxSize;
            // G0 tolerance, bound to DTol, from 0 to 100 with four decimals and a step of 0.0001.
            G0MinStepper.BindConditionallyEnabled(g => g.Value, ViewModel, m=> m.DTol);

            // G0 filter, bound to DMax, from 0.005 to 10000. Value is also set from DMax in the
            // initializer, and this value decides whether the warning icon is visible at first.
            var G0MaxStepper = new NumericUpDownWithUnitParsing(decimalPt: true) { Value = ViewModel.DMax, DecimalPlaces = 3, MinValue = 0.005, MaxValue = 10000, Increment = 0.001 };
            G0MaxStepper.ShowBorder = background;
            G0MaxStepper.Width = textboxSize;
            G0MaxStepper.ValueUpdateMode = NumericUpDownWithUnitParsingUpdateMode.LostFocusOrEnterPressed;
            G0MaxStepper.BindConditionallyEnabled(g => g.Value, ViewModel, m => m.DMax);

            // Evaluation Option: Tangency

            var G1MinStepper = new NumericUpDownWithUnitParsing(decimalPt: true) { Value = ViewModel.ATol, DecimalPlaces = 3, MinValue = 0.001, MaxValue = 90.0, Increment = 0.01 };
            G1MinStepper.ShowBorder = background;
            G1MinStepper.Width = textboxSize;
            G1MinStepper.BindConditionallyEnabled(g => g.Value, ViewModel, m => m.ATol);

            var G1MaxStepper = new NumericUpDownWithUnitParsing(decimalPt: true) { Value = ViewModel.AMax, DecimalPlaces = 1, MinValue = 1, MaxValue = 90.0, Increment = 0.1 };
            G1MaxStepper.ShowBorder = background;
            G1MaxStepper.Width = textboxSize;
            G1MaxStepper.BindConditionallyEnabled(g => g.Value, ViewModel, m => m.AMax);

            // Evaluation Option: Curvature

            var G2MinStepper = new NumericUpDownWithUnitParsing(decimalPt: true) { Value = ViewModel.CRTol, DecimalPlaces = 3, MinValue = 0.0, MaxValue = 1.0, Increment = 0.001 };
            G2MinStepper.ShowBorder = background;
            G2MinStepper.Width = textboxSize;
            G2MinStepper.BindConditionallyEnabled(g => g.Value, ViewModel, m => m.CRTol);

            // In the tolerance column, only the G2 stepper calls RefreshData directly. The G0 and
            // G1 tolerances reach the view model through their bindings and the TotalInvalidate
            // subscription.
            G2MinStepper.ValueChanged += (s, e) => ViewModel.RefreshData();

            var G2MaxStepper = new NumericUpDownWithUnitParsing(decimalPt: true) { Value = ViewModel.CRMax, DecimalPlaces = 3, MinValue = 0.001, MaxValue = 1.0, Increment = 0.001 };
            G2MaxStepper.ShowBorder = background;
            G2MaxStepper.Width = textboxSize;
            G2MaxStepper.BindConditionallyEnabled(g => g.Value, ViewModel, m => m.CRMax);

            // Evaluation Option: Flat 

            var flatStepper = new NumericUpDownByOrderOfMagnitude { Value = ViewModel.FlatRadius, MinValue = 2.3283064365386963e-10, MaxValue = double.MaxValue };
            flatStepper.Width = textboxSize;
            flatStepper.ShowBorder = background;
            flatStepper.BindConditionallyEnabled(vm => vm.Value, ViewModel, vm => vm.FlatRadius);
            flatStepper.ValueUpdateMode = NumericUpDownWithUnitParsingUpdateMode.LostFocusOrEnterPressed;

            flatStepper.ValueChanged += (s, e) => ViewModel.RefreshData();

            // Color settings

            var height = HostUtils.RunningOnOSX ? 15 : 20;

            // Four colour swatches, each bound through FillColor to one of G0Color, G1Color,
            // G2Color and FailColor, and created with the platform dependent height set just
            // above.
            var G0ColorCtrl = new TabPanels.Controls.ColorDrawable("G0Color", 10, height) { FullWidth = true };
            var G1ColorCtrl = new TabPanels.Controls.ColorDrawable("G1Color", 10, height) { FullWidth = true };
            var G2ColorCtrl = new TabPanels.Controls.ColorDrawable("G2Color", 10, height) { FullWidth = true };
            var failColorCtrl = new TabPanels.Controls.ColorDrawable("FailColor", 10, height) { FullWidth = true };

            G0ColorCtrl.BindConditionallyEnabled(c => c.FillColor, ViewModel, m => m.G0Color);
            G1ColorCtrl.BindConditionallyEnabled(c => c.FillColor, ViewModel, m => m.G1Color);
            G2ColorCtrl.BindConditionallyEnabled(c => c.FillColor, ViewModel, m => m.G2Color);
            failColorCtrl.BindConditionallyEnabled(c => c.FillColor, ViewModel, m => m.FailColor);

            // Layout

            var g0Label = new SecondaryLabel("G0")
            {
                ToolTip = Localization.LocalizeString("Distance in model units. Distances larger than the G0 tolerance\nwill not be considered positional continuous.", 2727),
            };

            var g1Label = new SecondaryLabel("G1")
            {
                ToolTip = Localization.LocalizeString("Angle in degrees. Angles larger than the G1 tolerance\nwill not be considered tangency continuous.", 3397)
            };

            var g2Label = new SecondaryLabel("G2")
            {
                ToolTip = Localization.LocalizeString("Relative curvature. Curvature differences larger than the\nG2 tolerance will not be considered curvature continuous.", 3398)
            };

            var g3Label = new SecondaryLabel(Localization.LocalizeString("Flat", 3399))
            {
                ToolTip = Localization.LocalizeString("A radius of curvature that is equal or larger than the flat radius\nwill be interpreted as flat (that is, having zero curvature).", 3400)
            };

            // Warning icon, only visible when the G0 filter value is larger than 1
            var warningCell = new Panel
            {
                Content = warningIcon,
                Padding = new Padding(0, 0, 20, 0) // space for Fail Button
            };
            // The warning appears whenever the G0 filter is above 1: a value of 1.0 shows nothing,
            // while 1.001 shows the icon. The ValueChanged handler below keeps this visibility in
            // step and also refreshes the view model data.
            warningCell.Visible = G0MaxStepper.Value > 1;
            warningCell.ToolTip = Localization.LocalizeString("Warning: Keep G0 Filter value as small as possible! Values larger than 1 can lead to incorrect evaluation results. Preferably, keep this value smaller than your smallest feature.", 2041);

            G0MaxStepper.ValueChanged += (s, e) =>
            {
                if (G0MaxStepper.Value > 1)
                {
                    warningCell.Visible = true;
                }
                else
                {
                    warningCell.Visible = false;
                }
                ViewModel.RefreshData();
            };

            // Evaluation settings section
            var evaluationSettingsHeader = new Rhino.UI.Controls.ExpanderHeader();
            // Five columns: row label, tolerance, filter with its warning, good colour and fail
            // colour. Only the G0 row has a fail swatch; the G1 and G2 rows leave that cell empty,
            // and the Flat row fills just the first two columns, with an empty string in the
            // third.
            evaluationSettingsHeader.ContentPanel.Content = new TableLayout
            {
                Padding = RhinoLayout.Padding(RhinoLayout.PaddingType.Tab),
                Spacing = RhinoLayout.Spacing(),
                Rows =
                {
                    // Row 1: Headers
                    new TableRow
                    {
                        Cells =
                        {
                            null,
                            Tolerance,
                            new TableLayout(
                                new TableRow
                                {
                                    Cells =
                                    {
                                        Filter,
                                        null,
                                        warningCell
                                    }
                                }
                            ),
                            goodIcon,
                            failIcon
                        }
                    },
                    // Row 2: G0 (left to right)
                    new TableRow
                    {
                        Cells =
                        {
                            g0Label,
                            G0MinStepper,
                            G0MaxStepper,
                            colorPanel(G0ColorCtrl),
                            colorPanel(failColorCtrl)
                        }
                    },
                    // Row 3: G1 (left to right)
                    new TableRow
                    {
                        Cells =
                        {
                            g1Label,
                            G1MinStepper,
                            G1MaxStepper,
                            colorPanel(G1ColorCtrl),
                            null
                        }
                    },
                    // Row 4: G2 (left to right)
                    new TableRow
                    {
                        Cells =
                        {
                            g2Label,
                            G2MinStepper,
                            G2MaxStepper,
                            colorPanel(G2ColorCtrl),
                            null
                        }
                    }
                    ,
                    // Row 5: Flat (left to right)
                    new TableRow
                    {
                        Cells =
                        {
                            g3Label,
                            flatStepper,
                            "",
                            null,
                            null
                        }
                    }
                }
            };
            evaluationSettingsHeader.UseLargeText = false;
            evaluationSettingsHeader.Expanded = ViewModel.EvaluationSettingsExpanded;
            evaluationSettingsHeader.SetHeaderContent(Localization.LocalizeString("Evaluation Settings", 2845));

            evaluationSettingsHeader.ExpandedChanged += (s, e) =>
            {
                ViewModel.EvaluationSettingsExpanded = evaluationSettingsHeader.Expanded;
            };

            // ================== Grid Settings Section =====================

            List<string> evalTitles = new List<string>()
            {
                Localization.LocalizeString("Edge", 2046),
                Localization.LocalizeString("G0", 2047),
                Localization.LocalizeString("G1", 2063),
                Localization.LocalizeString("G2", 2126)
            };
                
            // Column i shows element i of each row's string list, so the title order Edge, G0, G1,
            // G2 must match the order in which OnColumnHeaderClick fills each row: id, distance,
            // angle, relative curvature.
            int cellId = 0;

            foreach (string title in evalTitles)
            {
                // Header clicks are handled by OnColumnHeaderClick, which rebuilds the rows in a
                // new order and hands them back to the grid.
                EdgeGrid.Columns.Add(new GridColumn
                {
                    DataCell = new TextBoxCell(cellId),
                    HeaderText = title,
                    Sortable = true,
                    Visible = true,
                    MinWidth = 30
                });
                cellId++;
            }

            // Show filtered edges
            var toggleFiltered = new Rhino.UI.Controls.ToggleSwitch();
            // The initial state is copied from ShowFiltered and then bound; mouse up on the switch
            // triggers a full refresh. The Show Good Edges switch below works the same way with
            // ShowGoodEdges.
            toggleFiltered.IsOn = ViewModel.ShowFiltered;
            toggleFiltered.BindConditionallyEnabled(c => c.IsOn, ViewModel, m => m.ShowFiltered);
            toggleFiltered.MouseUp += (_, _) =>
            {
                TotalInvalidate();
            };

            // Show good edges
            var toggleGood = new Rhino.UI.Controls.ToggleSwitch();
            toggleGood.IsOn = ViewModel.ShowGoodEdges;
            toggleGood.BindConditionallyEnabled(c => c.IsOn, ViewModel, m => m.ShowGoodEdges);
            toggleGood.MouseUp += (_, _) =>
            {
                TotalInvalidate();
            };

            // ----- Ringed toggle switches -----
            var iconPadding = new TableLayout
            {
                Rows =
                {
                    null,
                    new TableRow
                    {
                        Cells =
                        {
                            null,
                            new TableCell(toggleGood, false),
                        }
                    },
                    null
                }
            };

            // Each of these small tables centres its control vertically with null rows above and
            // below, and pushes it to the right with a null cell on its left.
            var checkFailPadding = new TableLayout
            {
                Rows =
                {
                    null,
                    new TableRow
                    {
                        Cells =
                        {
                            null,
                            new TableCell(toggleFiltered, false),
                        }
                    },
                    null
                }
            };

            var zoomSliderPadding = new TableLayout
            {
                Rows =
                    {
                        null,
                        new TableRow
                        {
                            Cells =
                            {
                                null,
                                new TableCell(ZoomSlider, false),
                            }
                        },
                        null
                    }
            };

            // ----- Clickable labels -----
            
            var goodLabel = new ClickLabel(Localization.LocalizeString("Show Good Edges", 2846));
            var filteredLabel = new ClickLabel(Localization.LocalizeString("Show Filtered G1 and G2 Edges", 2847));
            var zoomLabel = new SecondaryLabel(Localization.LocalizeString("Zoom for Selected Edge", 2848));


            // A click on the label flips the matching switch and runs a full refresh, but only
            // when the label reports IsPressed at mouse up.
            goodLabel.MouseUp += (_, _) =>
            {
                if (goodLabel.IsPressed)
                {
                    toggleGood.IsOn = !toggleGood.IsOn;
                    TotalInvalidate();
                }
            };
            filteredLabel.MouseUp += (_, _) =>
            {
                if (filteredLabel.IsPressed)
                {
                    toggleFiltered.IsOn = !toggleFiltered.IsOn;
                    TotalInvalidate();
                }
            };


            // On Windows, hovering a label also puts its switch into the hover state.
            if (Rhino.Runtime.HostUtils.RunningOnWindows)
            {
                goodLabel.MouseEnter += (_, _) =>
                {
                    toggleGood.Hover = true;
                };
                goodLabel.MouseLeave += (_, _) =>
                {
                    toggleGood.Hover = false;
                };
                filteredLabel.MouseEnter += (_, _) =>
                {
                    toggleFiltered.Hover = true;
                };
                filteredLabel.MouseLeave += (_, _) =>
                {
                    toggleFiltered.Hover = false;
                };
            }

            var resultSection = new Rhino.UI.Controls.ExpanderHeader
            {
                ContentIndent = 0,
            };

            // Three option rows indented 11 pixels on the left, then the edge grid in a row of its
            // own underneath.
            resultSection.ContentPanel.Content = new TableLayout
            {
                Spacing = RhinoLayout.Spacing(),
                Rows =
                {
                    new TableRow
                    {
                        Cells =
                        {
                            new TableLayout
                            {
                                Padding = new Padding(11, 0, 0, 0), //padding left to match bottom grid and help panel
                                Spacing = RhinoLayout.Spacing(),
                                Rows =
                                {
                                    new TableRow
                                    {
                                        Cells =
                                        {
                                            goodLabel,
                                            null,
                                            iconPadding
                                        }
                                    },
                                    new TableRow
                                    {
                                        Cells =
                                        {
                                            filteredLabel,
                                            null,
                                            checkFailPadding
                                        }
                                    },
                                    new TableRow
                                    {
                                        Cells =
                                        {
                                            zoomLabel,
                                            null,
                                            zoomSliderPadding
                                        }
                                    }
                                }
                            }
                        }
                    },
                    new TableRow
                    {
                        Cells =
                        {
                            EdgeGrid
                        }
                    }
                }
            };

            resultSection.UseLargeText = false;
            resultSection.Expanded = true;
            resultSection.Collapsible = false;
            resultSection.SetHeaderContent(Localization.LocalizeString("Results", 2849));


            #endregion

            #region final UI rendering

            // Stacks the display, evaluate, display settings and evaluation settings sections
            // vertically, then an empty row, then the results section.
            var doublePanel = new DynamicLayout
            {
                Padding = new Padding(5),
                DefaultSpacing = new Size(6,4)
            };

            doublePanel.BeginVertical();

            doublePanel.AddRow(displaySection);
            doublePanel.EndVertical();

            doublePanel.BeginVertical();
            doublePanel.AddRow(evaluateSection);
            doublePanel.EndVertical();

            doublePanel.BeginVertical();

            doublePanel.AddRow(displaySettingsHeader);
            doublePanel.EndVertical();

            doublePanel.BeginVertical();
            doublePanel.AddRow(evaluationSettingsHeader);
            doublePanel.EndVertical();

            doublePanel.AddRow((Control[])null);
            
            doublePanel.BeginVertical();
            doublePanel.AddRow(resultSection);
            
            doublePanel.EndVertical();

            // Collects all sections in one panel, so the analysis toggle and Restore Defaults can
            // show or hide them together.
            mainContentPanel = new Panel();
            mainContentPanel.Content = doublePanel;

            var rootLayout = new DynamicLayout
            {
                Padding = new Padding(7),
                DefaultSpacing = new Size(6, 4)
            };
            
            var conduitPadding = new TableLayout
            {
                Rows =
                {
                    null,
                    new TableRow
                    {
                        Cells =
                        {
                            null,
                            new TableCell(conduitToggle, false),
                        }
                    },
                    null
                }
            };

            // Top row: the add, remove, restore and help buttons, followed by the analysis toggle,
            // all centred vertically with 4 pixels between items.
            rootLayout.AddRow(new StackLayout
            {
                Orientation = Orientation.Horizontal,
                Spacing = 4,
                VerticalContentAlignment = VerticalAlignment.Center,
                Items =
                {
                    buttonRow,
                    null,
                    conduitPadding
                },
            });

            rootLayout.AddRow(mainContentPanel);

            Content = rootLayout;

            // The main content starts visible only when the analysis toggle is on.
            mainContentPanel.Visible = conduitToggle.IsOn;

            #endregion
        }


        /// <summary>
        /// Reacts only to changes of the slider's Value1. The value is truncated to an int for
        /// ZoomLevel, so 3.7 becomes 3. With exactly one selected dot the view zooms to it at once;
        /// with none or several selected, only the stored level changes.
        /// </summary>
        private void ZoomLevel_PropertyChanged(object sender, PropertyChangedEventArgs e)
        {
            if (e.PropertyName == nameof(Rhino.UI.Controls.Slider.Value1) && sender is Rhino.UI.Controls.Slider slider)
            {
                ViewModel.ZoomLevel = (int)slider.Value1;

                if (ViewModel.CurrentDotIndices.Count == 1)
                {
                    ZoomToSphere(ViewModel.CurrentDotIndices.First());
                }
            }
        }

        private void GridInit(Rhino.RhinoDoc Doc)
        {
            EdgeGrid.ColumnHeaderClick += OnColumnHeaderClick;

            EdgeGrid.SelectedRowsChanged += EdgeGridSelectedRowsChanged;
        }
        /// <summary>
        /// True while this form changes the grid's selection or data store itself.
        /// EdgeGridSelectedRowsChanged then returns at once, so a programmatic change is not read
        /// back as a user pick.
        /// </summary>
        private bool _restoringGridSelection = false;
        /// <summary>
        /// True while a user pick in the grid is being passed to the view model; the constructor's
        /// PropertyChanged handler reads it so that it only redraws.
        /// </summary>
        private bool _selectionFromGrid = false;

        /// <summary>
        /// Selects the grid rows whose first cell parses to one of the given dot ids, and scrolls
        /// to the first such row in grid order. Ids go into a set, so duplicates count once, and
        /// rows with an empty or non-numeric first cell are skipped. An empty id list, or a data
        /// store with no List&lt;string&gt; rows, leaves nothing selected.
        /// </summary>
        internal void SelectDots(IEnumerable<int> dotIds)
        {
            _restoringGridSelection = true;
            try
            {
                EdgeGrid.UnselectAll();
                var ids = new HashSet<int>(dotIds);
                // This return, like the one below, still passes through finally, which clears the
                // flag.
                if (ids.Count == 0)
                    return;

                var items = EdgeGrid.DataStore?
                    .OfType<List<string>>()
                    .ToList();
                if (items == null)
                    return;

                int firstIndex = -1;
                for (int i = 0; i < items.Count; i++)
                {
                    var parts = items[i];
                    // For example, with ids {4, 9} and rows whose first cells are 9, 2 and 4, rows
                    // 0 and 2 are selected and the grid scrolls to row 0.
                    if (parts.Count > 0 && int.TryParse(parts[0], out var id) && ids.Contains(id))
                    {
                        EdgeGrid.SelectRow(i);
                        if (firstIndex < 0)
                            firstIndex = i;
                    }
                }

                if (firstIndex >= 0)
                    EdgeGrid.ScrollToRow(firstIndex);
            }
            finally
            {
                _restoringGridSelection = false;
            }
        }

        /// <summary>
        /// Replaces the grid rows without the change counting as a user selection, then reapplies
        /// the view model's current selection to the new rows. SelectDots sets and clears the same
        /// flag itself, so it is called after this flag is cleared.
        /// </summary>
        internal void SetGridDataStore(List<object> content)
        {
            _restoringGridSelection = true;
            try
            {
                EdgeGrid.DataStore = content;
            }
            finally
            {
                _restoringGridSelection = false;
            }
            SelectDots(ViewModel.CurrentDotIndices);
        }

        /// <summary>
        /// Turns a user grid selection into a view model selection, and is ignored while this form
        /// changes the grid itself. No selected rows clears the selection; one id selects that dot
        /// and zooms to it; two or more ids go to SetSelectionRange in row order. An exception is
        /// written to the command line only when a debugger is attached and the RhinoApp login
        /// check passes, and _selectionFromGrid is reset in every case.
        /// </summary>
        private void EdgeGridSelectedRowsChanged(object sender, EventArgs e)
        {
            if (_restoringGridSelection)
                return;

            _selectionFromGrid = true;
            try
            {
                var selectedRows = EdgeGrid.SelectedItems
                    .OfType<List<string>>()
                    .ToList();

                if (selectedRows.Count == 0)
                {
                    // No selection
                    ViewModel.ClearSelection();
                    Doc.Views.Redraw();
                    return;
                }

                // Extract IDs in row order
                var selectedIds = new List<int>();
                foreach (var row in selectedRows)
                {
                    if (row.Count > 0 && int.TryParse(row[0], out var id))
                        selectedIds.Add(id);
                }

                // If rows are selected but none has a parseable id, selectedIds is empty and goes
                // to SetSelectionRange as an empty list.
                if (selectedIds.Count == 1)
                {
                    // Single selection - select and zoom
                    ViewModel.SetSelection(selectedIds[0]);
                    ZoomToSphere(selectedIds[0]);
                }
                else
                {
                    // Multi-selection
                    ViewModel.SetSelectionRange(selectedIds);
                }

                Doc.Views.Redraw();
            }
            catch (Exception ex)
            {
                if (System.Diagnostics.Debugger.IsAttached && RhinoApp.IsLoggedInAsTelteRaUser) RhinoApp.WriteLine(ex.Message);
            }
            finally
            {
                _selectionFromGrid = false;
            }
        }

        /// <summary>
        /// Rebuilds the grid rows in a new order when a header is clicked. The Edge column assigns
        /// an ascending comparison on Id. The G0, G1 and G2 columns assign a descending comparison
        /// on Dist, Tan or Rel and then call Reverse on the data. Any other column index keeps the
        /// current comparison and only rebuilds the rows.
        /// </summary>
        private void OnColumnHeaderClick(object sender, GridColumnEventArgs e)
        {
            int columnIndex = EdgeGrid.Columns.IndexOf(e.Column);

            // row is filled and then replaced for each evaluation, so each entry in values is a
            // separate list.
            List<string> row = new List<string>();
            List<object> values = new List<object>();

            if (columnIndex == 0)
            {
                ViewModel.data.Sort = (x, y) => x.Id.CompareTo(y.Id);
            }
            else if (columnIndex == 1)
            {
                ViewModel.data.Sort = (x, y) => y.Dist.CompareTo(x.Dist);
                ViewModel.data.Reverse();
            }
            else if (columnIndex == 2)
            {
                ViewModel.data.Sort = (x, y) => y.Tan.CompareTo(x.Tan);
                ViewModel.data.Reverse();
            }
            else if (columnIndex == 3)
            {
                ViewModel.data.Sort = (x, y) => y.Rel.CompareTo(x.Rel);
                ViewModel.data.Reverse();
            }

            foreach (var eval in ViewModel.data)
            {
                row.Add(eval.Id.ToString());
                // Distance uses Precision decimals, while angle and relative curvature use three,
                // all in the invariant culture. With Precision 4, a distance of 0.012345 shows as
                // 0.0123 and an angle of 1.23456 as 1.235.
                row.Add(string.Format(CultureInfo.InvariantCulture, "{0:F" + ViewModel.Precision.ToString() + "}", eval.Dist));
                row.Add(string.Format(CultureInfo.InvariantCulture, "{0:F3}", eval.Tan));
                row.Add(string.Format(CultureInfo.InvariantCulture, "{0:F3}", eval.Rel));
                values.Add(row);
                row = new List<string>();
            }

            // Going through SetGridDataStore keeps the replacement from being read as a user
            // selection and restores the current selection on the reordered rows.
            SetGridDataStore(values);
        }

        /// <summary>
        /// Zooms the active viewport to a dot, then redraws. Negative ids and ids with no matching
        /// dot do nothing. The centre is the dot's MaxG0, MaxG1 or MaxG2 point for the current
        /// DotMode, with MaxG0 used for any other mode. The sphere radius is the first edge's
        /// length divided by ZoomLevel: an edge 40 long gives radius 10 at level 4 and radius 2 at
        /// level 20, so higher levels zoom closer. At level 0 the view is only redrawn.
        /// </summary>
        private void ZoomToSphere(int value)
        {
            if (value < 0)
                return;

            var foundValue = ViewModel.EvaluationDots.FirstOrDefault(d => d.id == value);
            if (foundValue == null) return;

            Point3d center = ViewModel.DotMode switch
            {
                ContinuityType.G0 => foundValue.MaxG0,
                ContinuityType.G1 => foundValue.MaxG1,
                ContinuityType.G2 => foundValue.MaxG2,
                _ => foundValue.MaxG0
            };

            if (ViewModel.ZoomLevel > 0)
            {
                Sphere sphere = new Sphere(center, foundValue.Edges[0].GetLength() / ViewModel.ZoomLevel);
                Doc.Views.ActiveView.ActiveViewport.ZoomBoundingBox(sphere.BoundingBox);
            }

            Doc.Views.Redraw();
        }

        //for esc
        public override void Close()
        {
            // Detaches the view model's events before the base close runs; OnClosing also calls
            // RemoveEvents.
            ViewModel.RemoveEvents();
            base.Close();
        }

        protected override void OnClosing(CancelEventArgs e)
        {
            // Teardown before the form closes. It clears the tracked object ids, detaches events,
            // and unregisters from GECDataBridge so it no longer holds this view model. It then
            // disables the conduit, clears its dots, sets ConduitVisible back to true, saves the
            // profiles and redraws so the analysis leaves the views.
            ViewModel.Guids.Clear();
            ViewModel.RemoveEvents();

            GECDataBridge.Instance.ViewModel = null;
            Conduit.Enabled = false;
            ViewModel.ClearEvaluationDots();

            ViewModel.ConduitVisible = true;
            EvaluationSettingsProfile.Save(ViewModel.Profiles);

            Doc.Views.Redraw();

            base.OnClosing(e);
        }
    }
}
