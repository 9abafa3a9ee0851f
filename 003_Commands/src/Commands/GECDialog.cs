/*
 * Builds and runs a floating Eto form for a global edge-continuity check: a settings area whose
 * controls feed the current evaluation profile in a view model, a results grid of per-edge
 * G0/G1/G2 values, and a conduit that draws evaluation dots in the Rhino views. The view model is
 * the form's DataContext, and most controls bind one-way from it, so each control writes its value
 * back through an event handler that then redraws or recomputes. Selecting a grid row or clicking
 * a cell sets the model's current dot index and zooms the active viewport to that dot's worst
 * point. An idle handler compares the model's deleted, added and undeleted object sets to decide
 * whether to re-evaluate, and closing the form saves the profiles and removes every drawn dot.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Linq;
using Eto.Drawing;
using Eto.Forms;
using Rhino;
using Rhino.Collections;
using Rhino.Geometry;
using Rhino.Resources;
using Rhino.Runtime;
using Rhino.UI;
using Rhino.UI.Internal.TabPanels.Controls;
using Rhino.UI.Controls;
using static Rhino.UI.Localization;

namespace Commands.Commands
{
    /// <summary>
    /// Owns the Eto layout, the results grid and the display conduit, and delegates data work to
    /// the view model that it stores as its DataContext.
    /// </summary>
    internal class GECDialog : Form
    {
        #region Parameters
        /// <summary>
        /// Reads the view model back from DataContext on each access; it is null before the
        /// constructor assigns DataContext, so no member may touch it earlier.
        /// </summary>
        internal GlobalEdgeContinuityViewModel Model => DataContext as GlobalEdgeContinuityViewModel;
        /// <summary>
        /// The document passed to the constructor, used for object lookup, viewport zoom and
        /// redraws.
        /// </summary>
        readonly RhinoDoc Doc;
        /// <summary>
        /// Created last in the constructor, so it is null while InitLayout runs; the handlers that
        /// use it fire only after construction finishes.
        /// </summary>
        internal EvalDotsConduit Conduit { get; }
        /// <summary>
        /// The results grid; InitLayout creates it and adds its columns, GridInit attaches its
        /// events, and OnColumnHeaderClick replaces its DataStore with lists of strings.
        /// </summary>
        internal GridView EdgeGrid { get; set; }
        /// <summary>
        /// Wraps every section below the top button row, so the analysis toggle and Restore
        /// Defaults can hide or show the whole settings area at once.
        /// </summary>
        private Panel mainContentPanel;
        /// <summary>
        /// Set by OnIdle when the watched objects changed, and always cleared again in OnIdle's
        /// finally block, so it never stays set between idle calls.
        /// </summary>
        bool RequiresRecalculate;
        #endregion

        #region DisplayOptions
        /// <summary>
        /// Public view of the chosen display option that keeps the segmented control's selection in
        /// step with the stored value.
        /// </summary>
        public ConduitItems SelectedOption
        {
            get => _selectedOption;
            set
            {
                // Skips work when the value is unchanged, which prevents a loop if the control's
                // selection change writes the same value back.
                if (_selectedOption != value)
                {
                    _selectedOption = value;
                    // Maps the enum value to its segment position through the list of all
                    // ConduitItems values, in declaration order.
                    int newIndex = _displayOptionsList.IndexOf(value);
                    if (displayOptions.SelectedIndex != newIndex)
                        displayOptions.SelectedIndex = newIndex;
                }
            }
        }

        /// <summary>
        /// Holds every ConduitItems value in declaration order; a segment index is converted to an
        /// enum value by indexing into this list, and back again with IndexOf.
        /// </summary>
        private readonly List<ConduitItems> _displayOptionsList = Enum.GetValues(typeof(ConduitItems)).Cast<ConduitItems>().ToList();
        /// <summary>
        /// Created with the field so the properties above can use it before InitLayout fills in its
        /// segments.
        /// </summary>
        private SegmentedButton displayOptions = new();
        private ConduitItems _selectedOption;



        /// <summary>
        /// Wraps a color swatch in a panel whose padding differs on macOS (2 on all sides) and on
        /// other platforms (2 horizontally, 0 vertically).
        /// </summary>
        private Panel colorPanel(ColorDrawable colorDrawable)
        {
            return new Panel()
            {
                Content = colorDrawable,
                Padding = HostUtils.RunningOnOSX ? new Padding(2, 2) : new Padding(2, 0)
            };
        }
        #endregion

        #region ContinuityType
        /// <summary>
        /// Same pattern as SelectedOption, but for the continuity type that is evaluated and shown.
        /// </summary>
        public ContinuityType SelectedContinuity
        {
            get => _selectedContinuity;
            set
            {
                if (_selectedContinuity != value)
                {
                    _selectedContinuity = value;
                    // Finds the position in the full ContinuityType list, which includes None.
                    int newIndex = _continuityOptionsList.IndexOf(value);
                    if (continuityOptions.SelectedIndex != newIndex)
                        continuityOptions.SelectedIndex = newIndex;
                }
            }
        }

        /// <summary>
        /// Every ContinuityType value in declaration order, used to translate between segment
        /// indexes and enum values.
        /// </summary>
        private readonly List<ContinuityType> _continuityOptionsList = Enum.GetValues(typeof(ContinuityType)).Cast<ContinuityType>().ToList();
        private SegmentedButton continuityOptions = new();
        private ContinuityType _selectedContinuity;
        #endregion

        /// <summary>
        /// Order matters: DataContext must exist before InitLayout reads Model, InitLayout must run
        /// before InitInvalidations so Children already holds the controls, and GridInit needs
        /// EdgeGrid from InitLayout.
        /// </summary>
        public GECDialog(RhinoDoc doc)
        {
            Title = LocalizeString("Global Edge Continuity", 2823);
            Doc = doc;
            Height = 600;
            Width = 320;
            // The minimum height of 75 matches the collapsed height used when analysis display is
            // switched off.
            MinimumSize = new Size(320, 75);
            Minimizable = false;
            Maximizable = false;
            // The view model receives the form itself, so the two reference each other for the
            // form's lifetime.
            DataContext = new GlobalEdgeContinuityViewModel(doc, this);
            // Keeps the grid selection in step when the model changes CurrentDotIndex, for example
            // from a click on a dot in the view.
            Model.PropertyChanged += (s, e) =>
            {
                if (e.PropertyName == nameof(Model.CurrentDotIndex)) SelectDot(Model.CurrentDotIndex);
            };
            InitLayout(doc);
            InitInvalidations(doc);
            GridInit(doc);
            this.UseRhinoStyle();
            ShowInTaskbar = false;
            // Event hooks are created only after the layout exists; Close and OnClosing call
            // RemoveEvents to undo them.
            Model.CreateEvents();
            // The conduit starts enabled or disabled according to the saved ConduitVisible flag of
            // the current profile.
            Conduit = new EvalDotsConduit(Doc, Model) { Enabled = Model.CurrentProfile.ConduitVisible };
        }

        /// <summary>
        /// Walks every check box, radio button list and unit-parsing stepper among the form's
        /// children and routes each change to TotalInvalidate, so any value edit causes a redraw, a
        /// model update and a repaint of the form.
        /// </summary>
        private void InitInvalidations(RhinoDoc Doc)
        {
            foreach (CheckBox chkbox in Children.OfType<CheckBox>())
                chkbox.CheckedChanged += TotalInvalidate;

            foreach (RadioButtonList radioButtonlist in Children.OfType<RadioButtonList>())
                radioButtonlist.SelectedIndexChanged += TotalInvalidate;

            foreach (NumericUpDownWithUnitParsing stepper in Children.OfType<NumericUpDownWithUnitParsing>())
                stepper.ValueChanged += TotalInvalidate;
        }

        /// <summary>
        /// Default parameters let this run both as an event handler and as a direct call with no
        /// arguments.
        /// </summary>
        internal void TotalInvalidate(object s = null, EventArgs e = null)
        {
            // Redraws the views before UpdateData runs, then invalidates the form and all its
            // children so they repaint with the new values.
            Model.Doc.Views.Redraw();
            Model.UpdateData();
            Invalidate(true);
        }

        /// <summary>
        /// Selects and scrolls to the grid row whose first column holds the given dot index as
        /// text; it does nothing if the grid has no rows or if no row matches.
        /// </summary>
        private void SelectDot(int dotIndex)
        {
            // The DataStore holds each row as a List<string> (see OnColumnHeaderClick); the
            // null-conditional covers a grid that has no data yet.
            var dataList = EdgeGrid.DataStore?.OfType<List<string>>().ToList();

            if (dataList != null && dataList.Count > 0)
            {
                // Compares the parsed id in column 0 rather than the row position, because sorting
                // changes the row order; for example, dot 7 may sit in row 2 after a sort by G1.
                int index = dataList.FindIndex(r => r.Count > 0 && int.TryParse(r[0], out int id) && id == dotIndex);

                if (index >= 0)
                {
                    // Selecting the row raises SelectedRowsChanged, which sets CurrentDotIndex
                    // again and zooms to the dot.
                    EdgeGrid.SelectRow(index);
                    EdgeGrid.ScrollToRow(index);
                }
            }
        }

        /// <summary>
        /// Builds every control, wires each one to the current profile, and assembles the sections
        /// into one layout that becomes the form's Content; it also fetches and updates the model
        /// data once before the layout is attached.
        /// </summary>
        private void InitLayout(RhinoDoc Doc)
        {
            // EdgeGridControl section
            EdgeGrid = new GridView { Border = BorderType.None, AllowColumnReordering = true };

            // Buttons
            int iconSize = PersistentSettings.RhinoAppSettings.GetInteger("TopRowButtonsSize", 16);

            var addObjectsButton = new ImageButton
            {
                ToolTip = LocalizeString("Add Selected Objects", 2824),
                Image = Assets.Rhino.Eto.Icons.TryGet(ResourceIds.PlusCircleSvg, new Size(iconSize, iconSize))
            };
            // Add and Remove hand control to the view model, which changes the set of evaluated
            // objects.
            addObjectsButton.Click += Model.AddObjects;
            addObjectsButton.CanFocus = true; // Note: Adds a focus outline

            var removeObjectsButton = new ImageButton
            {
                ToolTip = LocalizeString("Remove Selected Objects", 2825),
                Image = Assets.Rhino.Eto.Icons.TryGet(ResourceIds.RemoveObjectsSvg, new Size(iconSize, iconSize))
            };
            removeObjectsButton.Click += Model.RemoveObjects;
            removeObjectsButton.CanFocus = true; // Note: Adds a focus outline

            var zebraButton = new ImageButton
            {
                ToolTip = LocalizeString("Toggle Zebra", 2826),
                Image = Assets.Rhino.Eto.Icons.TryGet(ResourceIds.SurfaceAnalysisZebraAnalysisSvg, new Size(iconSize, iconSize))
            };
            zebraButton.Click += Model.OnZebraToggle;
            zebraButton.CanFocus = true; // Note: Adds a focus outline

            var restoreDefaultsButton = new ImageButton
            {
                ToolTip = LocalizeString("Restore Defaults", 2827),
                Image = Assets.Rhino.Eto.Icons.TryGet(ResourceIds.RestoreDefaultsSvg, new Size(iconSize, iconSize))
            };
            // Resets the profile first, then pushes its values into the controls that are not
            // refreshed by bindings, and restores the expanded height because the analysis panel
            // may have been collapsed.
            restoreDefaultsButton.Click += (s, e) =>
            {
                Model.ResetProfileToDefault();
                // Reset all visual components
                mainContentPanel.Visible = true;
                Height = 600;
                // Both segmented controls are set by index, using IndexOf on the full enum lists.
                displayOptions.SelectedIndex = _displayOptionsList.IndexOf(Model.CurrentProfile.labelsOrGraph);
                continuityOptions.SelectedIndex = _continuityOptionsList.IndexOf(Model.CurrentProfile.DotMode);
                // A final full invalidate updates the model and the views with the reset values.
                TotalInvalidate(null, EventArgs.Empty);
            };
            restoreDefaultsButton.CanFocus = true; // Note: Adds a focus outline

            var helpButton = new ImageButton
            {
                ToolTip = LocalizeString("Help", 2828),
                Image = Assets.Rhino.Eto.Icons.TryGet(ResourceIds.HelpSvgHelpSvg, new Size(iconSize, iconSize))
            };
            helpButton.CanFocus = true; // Note: Adds a focus outline
            helpButton.Click += (_, _) =>
            {
                RhinoHelp.Show("commands/globaledgecontinuity.htm");
            };

            // Button rows
            var row1 = new RhinoButtonRow { Spacing = 2 };
            // The left row holds the object and zebra actions, the right row holds reset and help;
            // the final layout places a flexible gap between them.
            row1.AddButton(addObjectsButton);
            row1.AddButton(removeObjectsButton);
            row1.AddButton(zebraButton);

            var row2 = new RhinoButtonRow { Spacing = 2 };
            row2.AddButton(restoreDefaultsButton);
            row2.AddButton(helpButton);

            // Zoom Slider
            var zoomSlider = new Rhino.UI.Controls.Slider(this)
            {
                Increment = 1,
                DisplayRange = false,
                Height = 12,
                Width = 100,
                BallMarker = true,
                DrawBarColor = false,
                ShowSettings = false
            };
            // The zoom range is 0 to 20 in steps of 1; 0 turns off the viewport zoom in
            // ZoomToSphere.
            zoomSlider.SetMinMax(0, 20);
            // Binds the slider's Value1 to the model's ZoomLevel one-way; the property handler
            // below reacts when the slider itself changes.
            zoomSlider.BindDataContext<int>("Value1", "ZoomLevel", DualBindingMode.OneWay, 1, 1);
            zoomSlider.BindDataContext(c => c.Value1, (GlobalEdgeContinuityViewModel m) => (double)m.ZoomLevel, mode: DualBindingMode.OneWay);
            // Removes the handler before adding it, so the subscription happens at most once.
            zoomSlider.PropertyChanged -= ZoomLevel_PropertyChanged;
            zoomSlider.PropertyChanged += ZoomLevel_PropertyChanged;


            // Settings that feed into eval dot model:
            var displayLabel = new SecondaryLabel(LocalizeString("Tolerance", 2829));
            var filterLabel = new SecondaryLabel(LocalizeString("Filter", 2830));
            // The pass and fail icons are column headers for the color swatch columns in the
            // evaluation table.
            var passIcon = Assets.Rhino.Eto.Icons.TryGet(ResourceIds.CheckPassSvg, new Size(12, 12));
            var failIcon = Assets.Rhino.Eto.Icons.TryGet(ResourceIds.CheckFailSvg, new Size(12, 12));
            var warningIcon = Assets.Rhino.Eto.Icons.TryGet(ResourceIds.Svg_WarningSvg, new Size(12, 12));
            const int maximumControlWidth = 80;

            // Text dot height stepper, whole numbers only; its range is enforced in ValueChanged
            // rather than with MinValue and MaxValue.
            var textdotHeightStepper = new NumericUpDownWithUnitParsing(forceUseUnits: true)
            {
                ShowBorder = true,
                DecimalPlaces = 0,
                Width = maximumControlWidth,
                Increment = 1,
            };
            // One-way binding: the profile value fills the control, but the control does not write
            // back through this binding.
            textdotHeightStepper.Bind(s => s.Value, Model, m => m.CurrentProfile.TextDotHeight, DualBindingMode.OneWay);
            textdotHeightStepper.ValueChanged += (sender, e) =>
            {
                // Clamps to 8 to 15, for example 20 becomes 15 and 3 becomes 8.
                if (textdotHeightStepper.Value < 8) textdotHeightStepper.Value = 8;
                if (textdotHeightStepper.Value > 15) textdotHeightStepper.Value = 15;
            };

            // Switches the whole analysis display on or off; the tooltip string is not localized,
            // unlike the other labels.
            var conduitToggle = new ToggleSwitch()
            {
                ToolTip = "Toggle Analysis Display",
                IsOn = true
            };
            conduitToggle.Bind(c => c.IsOn, Model, m => m.CurrentProfile.ConduitVisible, DualBindingMode.OneWay);
            // MouseUp is used instead of a binding because the binding is one-way, so the model's
            // ConduitVisible is written from here. When the conduit is turned off, the dots
            // are hidden explicitly because they are view UI objects that are not drawn by the
            // conduit.
            conduitToggle.MouseUp += (_, _) =>
            {
                // Writes the toggle state into the profile and the conduit; when the toggle is
                // off, the view's UIDot objects are hidden one by one because disabling the
                // conduit alone does not hide them.
                Model.CurrentProfile.ConduitVisible = conduitToggle.IsOn;
                Conduit.Enabled = Model.CurrentProfile.ConduitVisible;
                if (!Conduit.Enabled)
                    foreach (var dot in Model.EvaluationDots)
                    {
                        dot.UIDot.Visible = false;
                    }
                // Turning off also collapses the form to 75 pixels and hides the settings; turning
                // on restores 600 pixels.
                mainContentPanel.Visible = conduitToggle.IsOn;
                Height = conduitToggle.IsOn ? 600 : 75;
                TotalInvalidate();
            };

            // Display options
            displayOptions.SelectionMode = SegmentedSelectionMode.Single;
            // One segment per ConduitItems value, in enum order, so a segment's index matches the
            // position in _displayOptionsList.
            foreach (var item in Enum.GetValues(typeof(ConduitItems)).Cast<ConduitItems>())
            {
                displayOptions.Items.Add(new ButtonSegmentedItem { Width = 95, Text = item.ToFriendlyString() });
            }
            // Set selected based on the current profile
            int selected = _displayOptionsList.IndexOf(Model.CurrentProfile.labelsOrGraph);

            // Sets the initial segment from the profile before the change handler is attached, so
            // this first selection does not trigger a redraw.
            displayOptions.SelectedIndex = selected;

            // Maps the clicked segment back to a ConduitItems value and stores it in the profile,
            // then only redraws the views, because the display mode does not change the evaluated
            // data.
            displayOptions.SelectedIndexChanged += (sender, e) =>
            {
                int idx = displayOptions.SelectedIndex;
                // Guards against -1 (no selection) and any index outside the list.
                if (idx >= 0 && idx < _displayOptionsList.Count)
                {
                    var newValue = _displayOptionsList[idx]; // _displayOptionsList is List<ConduitItems>
                    // Skips the redraw when the same segment is chosen again.
                    if (!Equals(Model.CurrentProfile.labelsOrGraph, newValue))
                    {
                        Model.CurrentProfile.labelsOrGraph = newValue;
                        Model.Doc.Views.Redraw();
                    }
                }
            };

            // The Display section is always expanded and cannot be collapsed; null cells on both
            // sides center the segmented control.
            var displayHeader = new ExpanderHeader { ContentIndent = 0 };
            displayHeader.ContentPanel.Content = new TableLayout
            {
                Padding = RhinoLayout.Padding(RhinoLayout.PaddingType.Header),
                Spacing = RhinoLayout.Spacing(),
                Rows =
                {
                    new TableRow // Note: An extra top-level table is necessary to center this control nicely
                    {
                        Cells = { null, displayOptions, null }
                    }
                }
            };
            displayHeader.UseLargeText = false;
            displayHeader.Expanded = true;
            displayHeader.Collapsible = false;
            displayHeader.SetHeaderContent(LocalizeString("Display", 2833));

            // Continuity options
            continuityOptions.SelectionMode = SegmentedSelectionMode.Single;
            // One segment per continuity type, except None, which gets no button.
            foreach (var item in Enum.GetValues(typeof(ContinuityType)).Cast<ContinuityType>())
            {
                if (item == ContinuityType.None)
                    continue;
                continuityOptions.Items.Add(new ButtonSegmentedItem { Width = 95, Text = item.ToString() });
            }

            // Set selected based on the current profile
            continuityOptions.SelectedIndex = _continuityOptionsList.IndexOf(Model.CurrentProfile.DotMode);

            // Stores the chosen continuity mode in the profile and then runs a full invalidate,
            // because the mode changes which maximum point each dot uses and what the grid shows.
            continuityOptions.SelectedIndexChanged += (sender, e) =>
            {
                int idx = continuityOptions.SelectedIndex;
                // Rejects -1 and any index beyond the list before reading the list.
                if (idx >= 0 && idx < _continuityOptionsList.Count)
                {
                    var newValue = _continuityOptionsList[idx]; // _continuityOptionsList is List<ContinuityType>
                    if (!Equals(Model.CurrentProfile.DotMode, newValue))
                    {
                        Model.CurrentProfile.DotMode = newValue;
                        TotalInvalidate();
                    }
                }
            };

            var continuityHeader = new ExpanderHeader { ContentIndent = 0 };
            continuityHeader.ContentPanel.Content = new TableLayout
            {
                Padding = RhinoLayout.Padding(RhinoLayout.PaddingType.Header),
                Spacing = RhinoLayout.Spacing(),
                Rows =
                {
                    new TableRow // Note: An extra top-level table is necessary to center this control nicely
                    {
                        Cells = { null, continuityOptions, null }
                    }
                }
            };
            continuityHeader.UseLargeText = false;
            continuityHeader.Expanded = true;
            continuityHeader.Collapsible = false;
            continuityHeader.SetHeaderContent(LocalizeString("Evaluate", 2834));

            // Display settings
            var graphScaleStepper = new NumericUpDownWithUnitParsing(forceUseUnits: true)
            {
                ShowBorder = true,
                DecimalPlaces = 2,
                Width = maximumControlWidth,
                MinValue = 0.01,
                MaxValue = 2000000,
                Increment = 0.1,
            };
            // Graph scale, bound one-way from the profile, with a range of 0.01 to 2,000,000.
            graphScaleStepper.Bind(g => g.Value, Model, m => m.CurrentProfile.GraphScale, DualBindingMode.OneWay);
            graphScaleStepper.ValueChanged += (s, e) =>
            {
                // Makes the step a tenth of the current value, so the step grows with the scale:
                // at 2.5 a click moves by 0.25, and at 200 it moves by 20.
                graphScaleStepper.Increment = graphScaleStepper.Value / 10;
            };
            // The sample count applies only when focus leaves the field (LostFocus mode), not on
            // each keystroke.
            var sampleCountStepper = new NumericUpDownWithUnitParsing(forceUseUnits: true)
            {
                ShowBorder = true,
                Width = maximumControlWidth,
                Increment = 10,
                DecimalPlaces = 0,
                ValueUpdateMode = NumericUpDownWithUnitParsingUpdateMode.LostFocus
            };
            sampleCountStepper.Bind(s => s.Value, Model, m => m.CurrentProfile.Samples, DualBindingMode.OneWay);
            sampleCountStepper.ValueChanged += (s, e) =>
            {
                // Clamps the count to 10 to 500 and rounds it down to a multiple of 10, for
                // example 137 becomes 130, 5 becomes 10 and 503 becomes 500.
                if (sampleCountStepper.Value < 10) sampleCountStepper.Value = 10;
                if (sampleCountStepper.Value > 500) sampleCountStepper.Value = 500;
                if (sampleCountStepper.Value % 10 != 0) sampleCountStepper.Value -= sampleCountStepper.Value % 10;
                // The sample count changes how edges are evaluated, so the data is refreshed and
                // not only redrawn.
                Model.RefreshData();
            };
            // Wire thickness, whole numbers from 1 to 8.
            var wireThicknessStepper = new NumericUpDownWithUnitParsing(forceUseUnits: true)
            {
                ShowBorder = true,
                DecimalPlaces = 0,
                Width = maximumControlWidth,
                MinValue = 1,
                MaxValue = 8,
                Increment = 1,
            };
            wireThicknessStepper.Bind(g => g.Value, Model, m => m.CurrentProfile.WireThickness, DualBindingMode.OneWay);

            var graphScaleLabel = new SecondaryLabel(LocalizeString("Graph Scale", 2835));
            var sampleCountLabel = new SecondaryLabel(LocalizeString("Sample Count", 2836));
            var textDotSizeLabel = new SecondaryLabel(LocalizeString("Textdot Size", 2837));
            var wireThicknessLabel = new SecondaryLabel(LocalizeString("Wire Thickness", 2838));


            // Unlike the headers above, this section can be collapsed, and its expanded state is
            // saved in the profile.
            var displaySettingsHeader = new ExpanderHeader();
            displaySettingsHeader.ContentPanel.Content = new TableLayout
            {
                Padding = RhinoLayout.Padding(RhinoLayout.PaddingType.Header),
                Spacing = RhinoLayout.Spacing(),
                Rows =
                {
                    new TableRow
                    {
                        Cells =
                        {
                            graphScaleLabel,
                            null,
                            graphScaleStepper
                        }
                    },
                    new TableRow
                    {
                        Cells =
                        {
                            sampleCountLabel,
                            null,
                            sampleCountStepper
                        }
                    },
                    new TableRow
                    {
                        Cells =
                        {
                            textDotSizeLabel,
                            null,
                            textdotHeightStepper
                        }
                    },
                    new TableRow
                    {
                        Cells =
                        {
                           wireThicknessLabel,
                           null,
                           wireThicknessStepper
                        }
                    },
                }
            };
            displaySettingsHeader.UseLargeText = false;
            displaySettingsHeader.Expanded = Model.CurrentProfile.DisplaySettingsExpanded;
            displaySettingsHeader.SetHeaderContent(LocalizeString("Display Settings", 2839));
            // Stores the expanded state so the next time the dialog opens it shows the same state.
            displaySettingsHeader.ExpandedChanged += (s, e) =>
            {
                Model.CurrentProfile.DisplaySettingsExpanded = displaySettingsHeader.Expanded;
            };

            // Evaluation Settings
            var dTolStepper = new NumericUpDownWithUnitParsing(forceUseUnits: true)
            {
                ShowBorder = true,
                DecimalPlaces = 4,
                Width = maximumControlWidth,
                MinValue = 0.0,
                MaxValue = 100,
                Increment = 0.0001,
            };
            // G0 pass tolerance, shown with 4 decimals, from 0 to 100 in steps of 0.0001.
            dTolStepper.Bind(g => g.Value, Model, m => m.CurrentProfile.DTol, DualBindingMode.OneWay);
            // G0 filter maximum; it applies on lost focus, and its value decides whether the
            // warning icon is visible.
            var G0MaxStepper = new NumericUpDownWithUnitParsing(forceUseUnits: true)
            {
                ShowBorder = true,
                Value = Model.CurrentProfile.DMax,
                DecimalPlaces = 3,
                Width = maximumControlWidth,
                MinValue = 0.005,
                MaxValue = 10000,
                Increment = 0.001,
                ValueUpdateMode = NumericUpDownWithUnitParsingUpdateMode.LostFocus
            };
            G0MaxStepper.Bind(g => g.Value, Model, m => m.CurrentProfile.DMax, DualBindingMode.OneWay);
            // G1 angle tolerance in degrees, 0.001 to 90.
            var aTolStepper = new NumericUpDownWithUnitParsing(forceUseUnits: true)
            {
                Value = Model.CurrentProfile.ATol,
                ShowBorder = true,
                DecimalPlaces = 3,
                Width = maximumControlWidth,
                MinValue = 0.001,
                MaxValue = 90,
                Increment = 0.01,
            };
            aTolStepper.Bind(g => g.Value, Model, m => m.CurrentProfile.ATol, DualBindingMode.OneWay);
            // G1 filter maximum in degrees, 1 to 90, with one decimal.
            var aMaxStepper = new NumericUpDownWithUnitParsing(forceUseUnits: true)
            {
                Value = Model.CurrentProfile.AMax,
                ShowBorder = true,
                DecimalPlaces = 1,
                Width = maximumControlWidth,
                MinValue = 1,
                MaxValue = 90,
                Increment = 0.1,
            };
            aMaxStepper.Bind(g => g.Value, Model, m => m.CurrentProfile.AMax, DualBindingMode.OneWay);
            // G2 relative curvature tolerance, 0 to 1; a change refreshes the data right away.
            var crTolStepper = new NumericUpDownWithUnitParsing(forceUseUnits: true)
            {
                Value = Model.CurrentProfile.CRTol,
                ShowBorder = true,
                DecimalPlaces = 3,
                Width = maximumControlWidth,
                MinValue = 0,
                MaxValue = 1,
                Increment = 0.001,
            };
            crTolStepper.Bind(g => g.Value, Model, m => m.CurrentProfile.CRTol, DualBindingMode.OneWay);
            crTolStepper.ValueChanged += (s, e) => Model.RefreshData();
            // G2 filter maximum, 0.001 to 1.
            var crMaxStepper = new NumericUpDownWithUnitParsing(forceUseUnits: true)
            {
                Value = Model.CurrentProfile.CRMax,
                ShowBorder = true,
                DecimalPlaces = 3,
                Width = maximumControlWidth,
                MinValue = 0.001,
                MaxValue = 1,
                Increment = 0.001,
            };
            crMaxStepper.Bind(g => g.Value, Model, m => m.CurrentProfile.CRMax, DualBindingMode.OneWay);

            // This one is a little bit special...
            var flatRadiusInput = new NumericUpDownByOrderOfMagnitude()
            {
                Value = Model.CurrentProfile.FlatRadius,
                MinValue = 2.3283064365386963E-10,
                MaxValue = Double.MaxValue,
                Width = maximumControlWidth,
                ShowBorder = true
            };
            // Binds through the DataContext instead of the Model reference, so it follows whatever
            // view model the form holds.
            flatRadiusInput.BindDataContext(c => c.Value, (GlobalEdgeContinuityViewModel vm) => vm.CurrentProfile.FlatRadius, DualBindingMode.OneWay);
            flatRadiusInput.ValueUpdateMode = NumericUpDownWithUnitParsingUpdateMode.LostFocus;
            // Applies on lost focus; each committed change refreshes the data.
            flatRadiusInput.ValueChanged += (s, e) => Model.RefreshData();

            // Warning icon beside the Filter header; the right padding keeps it clear of the icons
            // that follow.
            var warningCell = new Panel
            {
                Content = warningIcon,
                Padding = new Padding(0, 0, 20, 0)
            };
            // The first visibility is set from the initial G0 maximum, and the handler below keeps
            // it updated.
            warningCell.Visible = G0MaxStepper.Value > 1;
            warningCell.ToolTip = LocalizeString("Warning: Keep G0 Filter value as small as possible! Values larger than 1 can lead to incorrect evaluation results. Preferably, keep this value smaller than your smallest feature.", 2041);
            // Shows the warning for any G0 filter value above 1 (for example 1.5 shows it, 1.0
            // hides it), then refreshes the data with the new filter.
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
                Model.RefreshData();
            };

            // Color panel
            int hgt = HostUtils.RunningOnOSX ? 15 : 20;
            var g0ColorPanel = new ColorDrawable("G0Color", 10, hgt)
            {
                FullWidth = true
            };
            var g1ColorPanel = new ColorDrawable("G1Color", 10, hgt)
            {
                FullWidth = true
            };
            var g2ColorPanel = new ColorDrawable("G2Color", 10, hgt)
            {
                FullWidth = true
            };
            var failColorPanel = new ColorDrawable("FailColor", 10, hgt)
            {
                FullWidth = true
            };

            // Each swatch fill comes from the matching model color through the DataContext,
            // one-way.
            g0ColorPanel.BindDataContext((ColorDrawable c) => c.FillColor, (GlobalEdgeContinuityViewModel m) => m.G0Color, DualBindingMode.OneWay);
            g1ColorPanel.BindDataContext((ColorDrawable c) => c.FillColor, (GlobalEdgeContinuityViewModel m) => m.G1Color, DualBindingMode.OneWay);
            g2ColorPanel.BindDataContext((ColorDrawable c) => c.FillColor, (GlobalEdgeContinuityViewModel m) => m.G2Color, DualBindingMode.OneWay);
            failColorPanel.BindDataContext((ColorDrawable c) => c.FillColor, (GlobalEdgeContinuityViewModel m) => m.FailColor, DualBindingMode.OneWay);

            // The G0, G1 and G2 row labels carry tooltips that explain the unit of each tolerance.
            var g0Label = new SecondaryLabel("G0");
            g0Label.ToolTip = LocalizeString("Distance in model units. Distances larger than the G0 tolerance\nwill not be considered positional continuous.", 2727);
            var g1Label = new SecondaryLabel("G1");
            g1Label.ToolTip = LocalizeString("Angle in degrees. Angles larger than the G1 tolerance\nwill not be considered tangency continuous.", 3397);
            var g2Label = new SecondaryLabel("G2");
            g2Label.ToolTip = LocalizeString("Relative curvature. Curvature differences larger than the\nG2 tolerance will not be considered curvature continuous.", 3398);
            var flatLabel = new SecondaryLabel(LocalizeString("Flat", 3399));
            flatLabel.ToolTip = LocalizeString("A radius of curvature that is equal or larger than the flat radius\nwill be interpreted as flat (that is, having zero curvature).", 3400);

            // A five-column grid: row label, pass tolerance, filter maximum, pass color and fail
            // color; the header row places the Filter label and warning above the filter column
            // and the pass and fail icons above the two color columns.
            var evaluationSettingsHeader = new ExpanderHeader();
            evaluationSettingsHeader.ContentPanel.Content = new TableLayout
            {
                Padding = RhinoLayout.Padding(RhinoLayout.PaddingType.Header),
                Spacing = RhinoLayout.Spacing(),
                Rows =
                {
                    new TableRow
                    {
                        // The leading null leaves the label column empty in the header row.
                        Cells =
                        {
                            null,
                            displayLabel,
                            new TableLayout()
                            {
                                Rows = {
                                    new TableRow
                                    {
                                        Cells =
                                        {
                                            filterLabel,
                                            null,
                                            warningCell
                                        }
                                    }
                                    }
                            },
                            passIcon,
                            failIcon
                        }
                    },
                    new TableRow
                    {
                        Cells =
                        {
                            g0Label,
                            dTolStepper,
                            G0MaxStepper,
                            colorPanel(g0ColorPanel),
                            colorPanel(failColorPanel)
                        }
                    },
                    new TableRow
                    {
                        Cells =
                        {
                            g1Label,
                            aTolStepper,
                            aMaxStepper,
                            colorPanel(g1ColorPanel),
                            null
                        }
                    },
                    new TableRow
                    {
                        Cells =
                        {
                            g2Label,
                            crTolStepper,
                            crMaxStepper,
                            colorPanel(g2ColorPanel),
                            null
                        }
                    },
                    new TableRow
                    {
                        Cells =
                        {
                            flatLabel,
                            flatRadiusInput,
                            "",
                            null,
                            null
                        }
                    }
                }
            };
            evaluationSettingsHeader.UseLargeText = false;
            evaluationSettingsHeader.Expanded = Model.CurrentProfile.EvaluationSettingsExpanded;
            evaluationSettingsHeader.SetHeaderContent(LocalizeString("Evaluation Settings", 2845));
            evaluationSettingsHeader.ExpandedChanged += (s, e) =>
            {
                Model.CurrentProfile.EvaluationSettingsExpanded = evaluationSettingsHeader.Expanded;
            };

            // Results
            List<string> labels = new List<string>() { "Edge ", "G0", "G1", "G2 abs", "G2 rel" };
            // Column indexes match the string positions of each row list built in
            // OnColumnHeaderClick: 0 id, 1 G0, 2 G1, 3 G2 abs, 4 G2 rel.
            int labelIndex = 0;
            foreach (string label in labels)
            {
                // Each TextBoxCell reads one element by index from a List<string> row.
                EdgeGrid.Columns.Add(new GridColumn()
                {
                    DataCell = new TextBoxCell(labelIndex),
                    HeaderText = label,
                    Sortable = true,
                    Visible = true,
                    MinWidth = 30
                });
                labelIndex++;
            }

            // The Show Filtered and Show Good Edges toggles write the profile on MouseUp, because
            // their bindings only read from the profile.
            var toggleFiltered = new ToggleSwitch()
            {
                IsOn = Model.CurrentProfile.ShowFiltered
            };
            toggleFiltered.Bind(c => c.IsOn, Model, m => m.CurrentProfile.ShowFiltered, DualBindingMode.OneWay);
            // After storing the new state, a full invalidate updates the data and the grid.
            toggleFiltered.MouseUp += (_, _) =>
            {
                Model.CurrentProfile.ShowFiltered = toggleFiltered.IsOn;
                TotalInvalidate();
            };
            var toggleGood = new ToggleSwitch()
            {
                IsOn = Model.CurrentProfile.ShowGoodEdges
            };
            toggleGood.Bind(c => c.IsOn, Model, m => m.CurrentProfile.ShowGoodEdges, DualBindingMode.OneWay);
            toggleGood.MouseUp += (_, _) =>
            {
                Model.CurrentProfile.ShowGoodEdges = toggleGood.IsOn;
                TotalInvalidate();
            };


            // Null rows above and below the toggle center it vertically, and the null cell pushes
            // it to the right.
            TableLayout showGoodEdgesTable = new TableLayout()
            {
                Rows =
                {
                    null,
                    new TableRow
                    {
                        Cells =
                        {
                            null,
                            new TableCell(toggleGood, false)
                        }
                    },
                    null,
                }
            };

            TableLayout showFilteredEdgesTable = new TableLayout()
            {
                Rows =
                {
                    null,
                    new TableRow
                    {
                        Cells =
                        {
                            null,
                            new TableCell(toggleFiltered, false)
                        }
                    },
                    null,
                }
            };

            TableLayout zoomControl = new TableLayout()
            {
                Rows =
                {
                    null,
                    new TableRow
                    {
                        Cells =
                        {
                            null,
                            new TableCell(zoomSlider, false)
                        }
                    },
                    null,
                }
            };

            var showGoodEdges = new SecondaryLabel(LocalizeString("Show Good Edges", 2846));
            var showFiltered = new SecondaryLabel(LocalizeString("Show Filtered G1 and G2 Edges", 2847));
            var zoomLabel = new SecondaryLabel(LocalizeString("Zoom for Selected Edge", 2848));

            // Clicking a label flips its toggle in code, so the text works as part of the switch;
            // it then stores the state and invalidates like the toggle's own handler.
            showGoodEdges.MouseDown += (s, e) =>
            {
                toggleGood.IsOn = !toggleGood.IsOn;
                Model.CurrentProfile.ShowGoodEdges = toggleGood.IsOn;
                TotalInvalidate();
            };
            showFiltered.MouseDown += (s, e) =>
            {
                toggleFiltered.IsOn = !toggleFiltered.IsOn;
                Model.CurrentProfile.ShowFiltered = toggleFiltered.IsOn;
                TotalInvalidate();
            };

            // The Results section is always expanded and cannot be collapsed; its options table
            // sits above the grid.
            var resultsHeader = new ExpanderHeader { ContentIndent = 0 };
            resultsHeader.ContentPanel.Content = new TableLayout
            {
                Spacing = RhinoLayout.Spacing(),
                Rows =
                {
                    new TableRow
                    {
                        Cells =
                        {
                            new TableLayout()
                            {
                                // The 11-pixel left padding sets the options in from the section
                                // edge.
                                Padding = new Padding(11, 0, 0, 0),
                                Spacing = RhinoLayout.Spacing(),
                                Rows =
                                {
                                    new TableRow
                                    {
                                        Cells =
                                        {
                                            showGoodEdges,
                                            null,
                                            showGoodEdgesTable
                                        }
                                    },
                                    new TableRow
                                    {
                                        Cells =
                                        {
                                            showFiltered,
                                            null,
                                            showFilteredEdgesTable
                                        }
                                    },
                                    new TableRow
                                    {
                                        Cells =
                                        {
                                            zoomLabel,
                                            null,
                                           zoomControl
                                        }
                                    }
                                }
                            }
                         }
                    },
                    new TableRow
                    {
                        Cells = { EdgeGrid }
                    }
                }
            };

            resultsHeader.UseLargeText = false;
            resultsHeader.Expanded = true;
            resultsHeader.Collapsible = false;
            resultsHeader.SetHeaderContent(LocalizeString("Results", 2849));

            // Loads the model data and updates it once before the layout is attached, so the grid
            // and dots start filled.
            Model.GetData();
            Model.UpdateData();

            // Stacks the five sections vertically; the empty row between Evaluation Settings and
            // Results takes up the spare height.
            var mainLayout = new DynamicLayout()
            {
                Padding = new Padding(5),
                DefaultSpacing = new Size(6, 4)
            };
            mainLayout.BeginVertical();
            mainLayout.AddRow(displayHeader);
            mainLayout.EndVertical();
            mainLayout.BeginVertical();
            mainLayout.AddRow(continuityHeader);
            mainLayout.EndVertical();
            mainLayout.BeginVertical();
            mainLayout.AddRow(displaySettingsHeader);
            mainLayout.EndVertical();
            mainLayout.BeginVertical();
            mainLayout.AddRow(evaluationSettingsHeader);
            mainLayout.EndVertical();
            mainLayout.AddRow(null);
            mainLayout.BeginVertical();
            mainLayout.AddRow(resultsHeader);
            mainLayout.EndVertical();

            // Wrapping the sections in one panel is what lets the analysis toggle and Restore
            // Defaults show or hide them together.
            mainContentPanel = new Panel(){Content = mainLayout};

            var layout = new DynamicLayout
            {
                Padding = new Padding(7),
                DefaultSpacing = new Size(6, 4)
            };
            var row3Layout = new TableLayout()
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
                    null,
                }
            };


            // The top row is left buttons, a flexible gap, right buttons, then the analysis
            // toggle.
            layout.AddRow(new TableLayout()
            {
                Rows =
                {
                    new TableRow
                    {
                        Cells = {row1, null, row2, row3Layout }
                    }
                }
            });
            layout.AddRow(mainContentPanel);

            // Assigning Content must come before InitInvalidations, which finds the controls
            // through Children.
            Content = layout;
            // Makes sure that the main Panel (with all the stuff below the conduit enable button) is visible if the conduit enable is true
            mainContentPanel.Visible = conduitToggle.IsOn;
        }

        /// <summary>
        /// Zooms again whenever the slider's Value1 changes, using the current dot and the new
        /// ZoomLevel.
        /// </summary>
        private void ZoomLevel_PropertyChanged(object sender, PropertyChangedEventArgs e)
        {
            if (e.PropertyName == "Value1")
            {
                ZoomToSphere();
            }
        }

        /// <summary>
        /// Attaches the grid's header click, cell click and row selection handlers; EdgeGrid must
        /// already exist.
        /// </summary>
        private void GridInit(RhinoDoc Doc) // Set up the data grid and model
        {
            EdgeGrid.ColumnHeaderClick += OnColumnHeaderClick;
            EdgeGrid.CellClick += OnCellClick;
            EdgeGrid.SelectedRowsChanged += EdgeGridSelectedRowsChanged;
        }

        /// <summary>
        /// Reads the modifier keys through System.Windows.Forms and returns true only when Control
        /// is among them.
        /// </summary>
        private bool IsControlKeyPressed()
        {
            return (System.Windows.Forms.Control.ModifierKeys & System.Windows.Forms.Keys.Control) == System.Windows.Forms.Keys.Control;
        }

        /// <summary>
        /// Keeps CurrentDotIndex in step with the selected grid row and zooms to it; with Control
        /// held, it only clears the index when the selection is not a single row, then redraws.
        /// </summary>
        private void EdgeGridSelectedRowsChanged(object sender, EventArgs e)
        {
            try
            {
                if (IsControlKeyPressed())
                {
                    var item = EdgeGrid.SelectedItem;

                    // With Control held, SelectedItem is not a List<string> row when nothing is
                    // selected, so the current dot is cleared.
                    if (!(item is List<string>))
                        Model.CurrentDotIndex = -1;

                    Doc.Views.Redraw();
                    return;
                }

                var selectedItem = EdgeGrid.SelectedItem;

                // With no usable row, the view is still redrawn so the previous highlight can
                // update.
                if (!(selectedItem is List<string> row))
                {
                    Doc.Views.Redraw();
                    return;
                }

                var firstColumn = row.FirstOrDefault();

                // Rows whose first cell is not a whole number are ignored, and the current dot
                // stays as it was.
                if (!int.TryParse(firstColumn, out int dotIndex))
                    return;

                // Setting the index raises PropertyChanged, which calls SelectDot, which then
                // finds the row that is already selected.
                Model.CurrentDotIndex = dotIndex;
                ZoomToSphere();
            }
            catch (Exception ex)
            {
                // Errors are only written to the command line when a debugger is attached and the
                // IsLoggedInAsTelteRaUser flag is set; otherwise they are dropped.
                if (System.Diagnostics.Debugger.IsAttached && RhinoApp.IsLoggedInAsTelteRaUser)
                    RhinoApp.WriteLine(ex.Message);
            }
        }

        /// <summary>
        /// Sorts the model data by the clicked column and then rebuilds the whole grid DataStore
        /// from the sorted data, formatting each value as text.
        /// </summary>
        private void OnColumnHeaderClick(object sender, GridColumnEventArgs e)
        {
            // The header's position in EdgeGrid.Columns picks the sort key, matching the column
            // order built in InitLayout.
            int index = EdgeGrid.Columns.IndexOf(e.Column);
            // Enable sorting dependant on rowColumn click

            if (index == 0)
                Model.data.Sort = (x, y) => x.Id.CompareTo(y.Id);
            else if (index == 1)
            {
                // For the value columns the comparison puts larger values first, and Reverse is
                // then called on the collection; the Id column gets an ascending comparison and no
                // Reverse.
                Model.data.Sort = (x, y) => y.Dist.CompareTo(x.Dist);
                Model.data.Reverse();
            }
            else if (index == 2)
            {
                Model.data.Sort = (x, y) => y.Tan.CompareTo(x.Tan);
                Model.data.Reverse();
            }
            else if (index == 3)
            {
                Model.data.Sort = (x, y) => y.Abs.CompareTo(x.Abs);
                Model.data.Reverse();
            }
            else if (index == 4)
            {
                Model.data.Sort = (x, y) => y.Rel.CompareTo(x.Rel);
                Model.data.Reverse();
            }

            // Each data item becomes one List<string> of five cells, in the same order as the grid
            // columns.
            List<object> r_list = new List<object>();
            List<string> l_list = new List<string>();
            foreach (var data in Model.data)
            {
                l_list.Add(data.Id.ToString());
                // The G0 distance uses the model's Precision for its decimals; for example, with
                // Precision 3, the value 0.12345 shows as "0.123". The invariant culture keeps a
                // dot as the decimal separator, so the int.TryParse of column 0 elsewhere is not
                // affected by locale.
                l_list.Add(string.Format(System.Globalization.CultureInfo.InvariantCulture, "{0:F" + Model.Precision + "}", data.Dist));
                l_list.Add(string.Format(System.Globalization.CultureInfo.InvariantCulture, "{0:F3}", data.Tan));
                l_list.Add(string.Format(System.Globalization.CultureInfo.InvariantCulture, "{0:F4}", data.Abs));
                l_list.Add(string.Format(System.Globalization.CultureInfo.InvariantCulture, "{0:F3}", data.Rel));
                r_list.Add(l_list);
                // A new list is started for each row so that the rows do not share one list.
                l_list = new List<string>();
            }
            // Replacing the DataStore clears the grid's current selection.
            EdgeGrid.DataStore = r_list;
        }

        /// <summary>
        /// Clears the current dot first, so a click on a row that cannot be parsed leaves no dot
        /// selected; a valid row sets the dot and zooms to it.
        /// </summary>
        private void OnCellClick(object sender, GridCellMouseEventArgs e)
        {
            try
            {
                Model.CurrentDotIndex = -1;
                var selectedItem = e.Item;

                if (!(selectedItem is List<string> row))
                    return;

                var firstColumn = row.FirstOrDefault();

                if (!int.TryParse(firstColumn, out int dotIndex))
                    return;

                Model.CurrentDotIndex = dotIndex;
                ZoomToSphere();
            }
            catch (Exception ex)
            {
                if (System.Diagnostics.Debugger.IsAttached && RhinoApp.IsLoggedInAsTelteRaUser)
                    RhinoApp.WriteLine(ex.Message);
            }
        }

        /// <summary>
        /// Zooms the active viewport around the current dot's worst point for the active continuity
        /// mode and always redraws, unless no dot is selected.
        /// </summary>
        private void ZoomToSphere()
        {
            int index = Model.CurrentDotIndex;

            // -1 means no dot is selected; nothing is zoomed and nothing is redrawn.
            if (index < 0)
                return;

            // CurrentDotIndex is used as a position in EvaluationDots, not as a search for a
            // matching id.
            var dot = Model.EvaluationDots[Model.CurrentDotIndex];
            // Picks the maximum point for G0, G1 or G2; any other mode, including None, falls back
            // to the G0 point.
            var point = Model.CurrentProfile.DotMode switch
            {
                ContinuityType.G0 => dot.MaxG0,
                ContinuityType.G1 => dot.MaxG1,
                ContinuityType.G2 => dot.MaxG2,
                _ => dot.MaxG0
            };

            // At ZoomLevel 0 there is no zoom and only a redraw, which also avoids dividing by
            // zero.
            if (Model.ZoomLevel > 0)
            {
                // The sphere radius is the first edge's length divided by ZoomLevel; for example,
                // an edge of length 40 at level 4 gives radius 10, so a higher level zooms in
                // closer.
                var sphere = new Sphere(point, dot.Edges[0].GetLength() / Model.ZoomLevel);
                Doc.Views.ActiveView.ActiveViewport.ZoomBoundingBox(sphere.BoundingBox);
            }

            Doc.Views.Redraw();
        }

        /// <summary>
        /// Runs on idle and compares the model's deleted, added and undeleted sets of object ids to
        /// choose between no action, a full refresh, or a local re-evaluation of a single replaced
        /// object.
        /// </summary>
        internal void OnIdle(object sender, EventArgs e)
        {
            // Collects the ids to drop; they are removed after the loop because Model.Guids cannot
            // change while it is being enumerated.
            var temporaryGuidList = new HashSet<Guid>();

            try
            {
                // For each watched id: deleted and added again, or deleted and undeleted, marks a
                // recalculation; deleted only means the object is gone, so its id is dropped.
                foreach (var guid in Model.Guids)
                {
                    if (Model.deletedObjects.Contains(guid) && Model.addedObjects.Contains(guid))
                        RequiresRecalculate = true;

                    if (Model.deletedObjects.Contains(guid) && Model.undeletedObjects.Contains(guid))
                        RequiresRecalculate = true;

                    if (Model.deletedObjects.Contains(guid) &&
                        !Model.addedObjects.Contains(guid) &&
                        !Model.undeletedObjects.Contains(guid))
                        temporaryGuidList.Add(guid);
                }

                // Any dropped id also requires a recalculation.
                if (temporaryGuidList.Count > 0)
                {
                    RequiresRecalculate = true;

                    foreach (var guid in temporaryGuidList)
                        Model.Guids.Remove(guid);
                }
            }
            catch (Exception ex)
            {
                if (System.Diagnostics.Debugger.IsAttached && RhinoApp.IsLoggedInAsTelteRaUser)
                    RhinoApp.WriteLine(ex.Message);
            }

            // With no relevant change, the sets are left as they are for a later idle call.
            if (!RequiresRecalculate)
            {
                return;
            }

            try
            {
                // More than one added object means a bulk change, so all three sets are cleared
                // and the whole data set is refreshed.
                if (Model.addedObjects.Count > 1)
                {
                    Model.deletedObjects.Clear();
                    Model.addedObjects.Clear();
                    Model.undeletedObjects.Clear();
                    Model.RefreshData();
                    return;
                }

                // Exactly one deleted object: if nothing was added, the deletion alone triggers a
                // plain refresh; if something was added, it is handled as a replacement below.
                if (Model.deletedObjects.Count == 1)
                {
                    if (Model.addedObjects.Count == 0)
                    {
                        Model.deletedObjects.Clear();
                        Model.RefreshData();
                        return;
                    }

                    // Only the first added id is looked up and converted to a Brep.
                    var guid = Model.addedObjects.FirstOrDefault();
                    var obj = Doc.Objects.FindId(guid);
                    var brep = Brep.TryConvertBrep(obj.Geometry);

                    // A replacement with more than one face gets a full refresh instead of the
                    // local update below.
                    if (brep.Faces.Count > 1)
                    {
                        Model.deletedObjects.Clear();
                        Model.addedObjects.Clear();
                        Model.undeletedObjects.Clear();
                        Model.RefreshData();
                        return;
                    }

                    // Saves the current dots and ids so they can be restored after a temporary
                    // evaluation.
                    Model.temporaryDots.AddRange(Model.EvaluationDots);
                    Model.temporaryGuidList.AddRange(Model.Guids);

                    Model.EvaluationDots.Clear();

                    // Evaluates the replaced object alone: EvaluationDots is emptied and the
                    // deleted id is added to Guids before RefreshData runs.
                    Model.Guids.Add(Model.deletedObjects.FirstOrDefault());

                    Model.deletedObjects.Clear();
                    Model.addedObjects.Clear();
                    Model.undeletedObjects.Clear();

                    Model.RefreshData();

                    // Copies the dots that this temporary refresh produced, because EvaluationDots
                    // is about to be refilled with the saved ones.
                    var evalDotsList = new List<EvalDot>();

                    evalDotsList.AddRange(Model.EvaluationDots.Select(dot => dot));

                    Model.EvaluationDots.Clear();
                    Model.Guids.Clear();

                    // Restores the saved ids and dots in their original order, so existing
                    // positions and ids are kept.
                    foreach (var guidtoAdd in Model.temporaryGuidList)
                        Model.Guids.Add(guidtoAdd);

                    foreach (var dot in Model.temporaryDots)
                        Model.EvaluationDots.Add(dot);

                    // Builds a point list from the restored dots, in the same order as
                    // EvaluationDots, so ClosestIndex returns a valid position in that list.
                    var point3dList = new Point3dList();

                    foreach (var dot in Model.EvaluationDots)
                    {
                        var kkpt = dot.Position;
                        point3dList.Add(kkpt[0], kkpt[1], kkpt[2]);
                    }

                    foreach (var dot in evalDotsList)
                    {
                        var kkpt = dot.Position;
                        // Each new dot replaces the restored dot nearest to its position but keeps
                        // that dot's id, so grid rows and CurrentDotIndex stay valid; for example,
                        // a new dot near old dot 5 takes slot 5 and id 5.
                        var index = point3dList.ClosestIndex(kkpt);
                        var id = Model.EvaluationDots[index].id;
                        Model.EvaluationDots[index] = dot;
                        Model.EvaluationDots[index].id = id;
                    }

                    // The temporary lists are cleared so they are empty on the next idle call;
                    // UpdateData then pushes the merged dots to the view.
                    Model.temporaryGuidList.Clear();
                    Model.temporaryDots.Clear();
                    Model.UpdateData();
                    return;
                }

                // Every other combination clears the sets and refreshes only when the profile
                // allows automatic updates.
                Model.deletedObjects.Clear();
                Model.addedObjects.Clear();
                Model.undeletedObjects.Clear();

                if (Model.CurrentProfile.AutoUpdate)
                {
                    Model.RefreshData();
                }

                RequiresRecalculate = false;
            }
            catch (Exception ex)
            {
                if (System.Diagnostics.Debugger.IsAttached && RhinoApp.IsLoggedInAsTelteRaUser)
                    RhinoApp.WriteLine($"Error in GECDialog: {ex.Message}");
                Doc.Views.Redraw();
            }
            finally
            {
                // The flag is reset in finally, so an exception or an early return never leaves it
                // set for the next idle call.
                RequiresRecalculate = false;
            }
        }

        /// <summary>
        /// Removes the model's event hooks before the base close.
        /// </summary>
        public override void Close()
        {
            Model.RemoveEvents();
            base.Close();
        }

        /// <summary>
        /// Tears down the analysis before the form closes: it stops tracking objects, unhooks
        /// events, disables the conduit and clears the dots.
        /// </summary>
        protected override void OnClosing(CancelEventArgs e)
        {
            Model.Guids.Clear();
            Model.RemoveEvents();
            Conduit.Enabled = false;
            Model.EvaluationDots.Clear();
            Doc.Views.Redraw();
            // ConduitVisible is set to true before saving, so the next dialog opens with the
            // analysis display on, whatever its state at close.
            Model.CurrentProfile.ConduitVisible = true;
            // Saves all profiles, including the settings and expanded states changed in this
            // session.
            EvaluationSettingsProfile.Save(Model.Profiles);
            // Removes every UIDot from the view's user interface, not only the dots this dialog
            // made, then redraws so they disappear.
            UIDot[] dots = Doc.ViewUserInterface.Find<UIDot>(); // Find all UIDots
            if (dots != null)
                Doc.ViewUserInterface.Remove(dots);
            Doc.Views.Redraw();
            base.OnClosing(e);
        }
    }
}
