/*
 * Builds and runs the Global Edge Continuity panel for one Rhino document: it lays out the
 * controls, binds them to that document's GlobalEdgeContinuityViewModel, and keeps a results grid,
 * the viewport conduit and the view model's selected dot indices in step. The view model calls
 * back through RowsReady, Session.Activated and Session.ZoomToSelectedDot, and the panel pushes
 * changes back through bound properties, SetSelection calls and TotalInvalidate. Two flags,
 * _restoringGridSelection and _selectionFromGrid, keep the grid's selection events and the view
 * model's CurrentDotIndices notifications from feeding back into each other. PanelShown attaches
 * session events and the conduit. PanelClosing detaches them, clears rows and dots, and saves the
 * evaluation profiles.
 */
using System;
using System.Linq;
using Eto.Drawing;
using Eto.Forms;
using Rhino;
using Rhino.UI;
using Rhino.UI.Controls;
using Rhino.Resources.Assets.Rhino.Eto;
using Rhino.Resources;
using Rhino.Geometry;
using System.Collections.Generic;
using System.Runtime.InteropServices;
using static Rhino.UI.Localization;
using Rhino.Runtime;
using Rhino.UI.Internal.TabPanels.Controls;
using System.ComponentModel;
using System.Diagnostics;
using System.Collections;

namespace Commands.Commands.GlobalEdgeContinuity;

/// <summary>
/// Panel for Global Edge Continuity
/// </summary>
[Guid("C6B746A6-A98E-43FE-8B7F-015A39C2E4B4")]
public class GECPanel : Panel, IPanel, IHelp
{
  /// <summary>
  /// Type.GUID returns the value of the Guid attribute on the class, so this id always matches the
  /// attribute above.
  /// </summary>
  public static Guid PanelId => typeof(GECPanel).GUID;

  /// <summary>
  /// Gets the panel for a document
  /// </summary>
  public static GECPanel FromDocument(uint documentSerialNumber) => Panels.GetPanel<GECPanel>(documentSerialNumber);

  /// <summary>
  /// Uses "as", so this is null whenever DataContext holds anything other than the view model; the
  /// panel lifecycle methods check for that null before touching session state.
  /// </summary>
  internal GlobalEdgeContinuityViewModel ViewModel => DataContext as GlobalEdgeContinuityViewModel;

  private RhinoDoc Doc { get; }

  internal EvalDotsConduit Conduit { get; }

  private Panel mainContentPanel;

  /// <summary>
  /// Holds every ConduitItems value in declaration order; InitLayout adds one segment per value, so
  /// a segment index and a list index mean the same option.
  /// </summary>
  readonly List<ConduitItems> _displayOptionsList = Enum.GetValues(typeof(ConduitItems)).Cast<ConduitItems>().ToList();
  SegmentedButton displayOptions = new SegmentedButton();

  /// <summary>
  /// Changes the segmented button only when the value really changes and the button is not already
  /// showing it, which keeps SelectedIndexChanged from firing again for nothing.
  /// </summary>
  internal ConduitItems SelectedOption
  {
    get => _selectedOption;
    set
    {
      if (_selectedOption != value)
      {
        _selectedOption = value;
        var index = _displayOptionsList.IndexOf(value);
        if (displayOptions.SelectedIndex != index)
          displayOptions.SelectedIndex = index;
      }
    }
  }
  private ConduitItems _selectedOption;

  /// <summary>
  /// Makes the color swatch focusable and wraps it in its own Panel before it is placed in a
  /// fixed-width grid cell.
  /// </summary>
  private Panel colorPanel(ColorDrawable colorDrawable)
  {
    colorDrawable.CanFocus = true;
    var panel = new Panel();
    panel.Content = colorDrawable;
    return panel;
  }

  private static Panel FixedWidthCell(Control content, int width)
    => new Panel { Width = width, Content = content };

  /// <summary>
  /// Holds every ContinuityType value, None included; the segmented button skips None, while
  /// SelectedIndex values are still looked up and set by index in this full list.
  /// </summary>
  readonly List<ContinuityType> _continuityOptionsList = Enum.GetValues(typeof(ContinuityType)).Cast<ContinuityType>().ToList();
  SegmentedButton continuityOptions = new SegmentedButton();

  /// <summary>
  /// Follows the same pattern as SelectedOption: the stored enum and the segmented button index are
  /// only written when they differ.
  /// </summary>
  internal ContinuityType SelectedContinuity
  {
    get => _selectedContinuity;
    set
    {
      if (_selectedContinuity != value)
      {
        _selectedContinuity = value;
        var index = _continuityOptionsList.IndexOf(value);
        if (continuityOptions.SelectedIndex != index)
          continuityOptions.SelectedIndex = index;
      }
    }
  }
  private ContinuityType _selectedContinuity;

  /// <summary>
  /// The order matters: DataContext must be set before InitLayout, which reads ViewModel
  /// throughout; GridInit needs the EdgeGrid that InitLayout creates; InitInvalidations can only
  /// find child controls once the layout exists.
  /// </summary>
  public GECPanel(uint documentRuntimeSerialNumber)
  {
    Doc = RhinoDoc.FromRuntimeSerialNumber(documentRuntimeSerialNumber);

    DataContext = GlobalEdgeContinuityViewModel.FromDocument(documentRuntimeSerialNumber);
    // The view model hands freshly computed rows to SetGridRows, which merges them into the grid
    // and restores the selection.
    ViewModel.RowsReady = SetGridRows;
    ViewModel.Session.Activated = () => { TotalInvalidate(); };
    // When the selection came from the grid, the view model already holds it, so only a redraw is
    // needed. Any other change to CurrentDotIndices makes the view model refresh its data.
    ViewModel.PropertyChanged += (s, e) =>
    {
      if (e.PropertyName == nameof(GlobalEdgeContinuityViewModel.CurrentDotIndices))
      {
        if (_selectionFromGrid)
          ViewModel.Doc.Views.Redraw();
        else
          ViewModel.UpdateData();
      }
    };
    ViewModel.Session.ZoomToSelectedDot = ZoomToSphere;

    InitLayout(Doc);
    InitInvalidations(Doc);
    GridInit(Doc);

    // The conduit is created last. OnViewModelConduitVisibleChanged is already subscribed in
    // InitLayout, so it tests Conduit for null to ignore notifications that arrive before this
    // line.
    Conduit = new EvalDotsConduit(Doc, ViewModel);
  }

  public void PanelShown(uint documentSerialNumber, ShowPanelReason reason)
  {
    // Returns without doing anything when the DataContext is not a GlobalEdgeContinuityViewModel.
    var vm = ViewModel;
    if (vm == null)
      return;
    vm.Session.CreateEvents();
    Conduit.Enabled = vm.ConduitVisible;
    // Publishes the active view model through the shared GECDataBridge singleton; PanelClosing
    // sets it back to null.
    GECDataBridge.Instance.ViewModel = vm;
  }

  public void PanelHidden(uint documentSerialNumber, ShowPanelReason reason)
  {
    
  }

  /// <summary>
  /// Tears down in order: it forgets tracked object ids, stops session events, withdraws the view
  /// model from the bridge, hides the conduit, drops the evaluation dots and empties the grid.
  /// </summary>
  public void PanelClosing(uint documentSerialNumber, bool onCloseDocument)
  {
    var vm = ViewModel;
    if (vm == null)
      return;
    vm.Session.Guids.Clear();
    vm.Session.RemoveEvents();
    GECDataBridge.Instance.ViewModel = null;
    Conduit.Enabled = false;
    vm.Session.ClearEvaluationDots();
    SetGridRows(new List<EvalRow>());
    // _closing makes OnViewModelConduitVisibleChanged return early, so putting ConduitVisible back
    // to true here does not re-enable the conduit or trigger a full invalidate. The finally block
    // clears the flag even if a handler throws.
    _closing = true;
    try
    {
      vm.ConduitVisible = true;
    }
    finally
    {
      _closing = false;
    }
    // Saves the session's profiles after the reset above. The document is looked up again by
    // serial number, and the null-conditional skips the redraw if it no longer resolves.
    EvaluationSettingsProfile.Save(vm.Session.SavedProfiles); 
    var doc = RhinoDoc.FromRuntimeSerialNumber(documentSerialNumber);
    doc?.Views.Redraw();
  }

  public string HelpUrl => @"commands/globaledgecontinuity.htm";

  private void CallForHelp()
  {
    RhinoHelp.Show(HelpUrl);
  }

  /// <summary>
  /// Attaches TotalInvalidate to every CheckBox and NumericUpDownWithUnitParsing that Children
  /// reaches, so editing any of them redraws the views and recomputes the data.
  /// </summary>
  private void InitInvalidations(RhinoDoc Doc)
  {
    var checkBoxes = Children.OfType<CheckBox>();
    foreach (var c in checkBoxes)
    {
      c.CheckedChanged += TotalInvalidate;
    }
    var numSteppers = Children.OfType<NumericUpDownWithUnitParsing>();
    foreach (var c in numSteppers)
    {
      c.ValueChanged += TotalInvalidate;
    }
  }

  /// <summary>
  /// Removes the ConduitVisible listener that InitLayout attached to the view model, so a view
  /// model that outlives the panel no longer calls into it.
  /// </summary>
  protected override void Dispose(bool disposing)
  {
    if (DataContext is GlobalEdgeContinuityViewModel vm)
      vm.PropertyChanged -= OnViewModelConduitVisibleChanged;
    base.Dispose(disposing);
  }

  /// <summary>
  /// Its signature fits EventHandler, so it can be used directly as a control event handler or
  /// called with no arguments. It redraws the document views, has the view model recompute its
  /// data, then repaints this panel and its children.
  /// </summary>
  internal void TotalInvalidate(object s = null, EventArgs e = null)
  {
    ViewModel.Doc.Views.Redraw();
    ViewModel.UpdateData();
    Invalidate(true);
  }

  internal GridView EdgeGrid { get; set; }

  /// <summary>
  /// While _restoringGridSelection is true, EdgeGridSelectedRowsChanged ignores the selection
  /// events that come from code changing the grid; _selectionFromGrid marks view-model changes that
  /// came from the user selecting rows.
  /// </summary>
  bool _restoringGridSelection;
  bool _selectionFromGrid;

  /// <summary>
  /// Selects every grid row whose Id is in dotIds and scrolls to the first one in display order.
  /// For example, with rows showing ids 7, 3 and 5 and dotIds {5, 3}, rows 1 and 2 are selected and
  /// the view scrolls to row 1. Duplicate ids collapse in the HashSet. An empty set leaves the grid
  /// with nothing selected, and the finally block still clears the flag after that early return.
  /// </summary>
  internal void SelectDots(IEnumerable<int> dotIds)
  {
    _restoringGridSelection = true;
    try
    {
      EdgeGrid.UnselectAll();
      var ids = new HashSet<int>(dotIds);
      if (ids.Count == 0)
        return;
      var rows = ViewModel.data;
      var firstIndex = -1;
      for (var i = 0; i < rows.Count; i++)
      {
        if (!ids.Contains(rows[i].Id))
          continue;
        EdgeGrid.SelectRow(i);
        if (firstIndex < 0)
          firstIndex = i;
      }
      if (firstIndex >= 0)
        EdgeGrid.ScrollToRow(firstIndex);
    }
    finally
    {
      _restoringGridSelection = false;
    }
  }

  bool _closing;

  /// <summary>
  /// ApplyRows reports whether the existing rows were updated in place and which row indexes
  /// changed. Only those rows are reloaded, and the flag stops the reload's selection events from
  /// overwriting the view model's selection.
  /// </summary>
  internal void SetGridRows(List<EvalRow> rows)
  {
    _restoringGridSelection = true;
    bool updatedInPlace;
    try
    {
      updatedInPlace = ViewModel.ApplyRows(rows, out var updatedRowIndexes);
      if (updatedInPlace && updatedRowIndexes.Count > 0)
        EdgeGrid.ReloadData(updatedRowIndexes);
    }
    finally
    {
      _restoringGridSelection = false;
    }
    // If the rows were replaced, or the grid's highlighted rows no longer match CurrentDotIndices,
    // the selection is rebuilt from the view model.
    if (!updatedInPlace || !GridShowsSelection())
      SelectDots(ViewModel.CurrentDotIndices);
  }

  /// <summary>
  /// Compares the ids of the selected rows with the ids of the current rows that are also in
  /// CurrentDotIndices. Selected indexes outside the row range are dropped, and current ids that
  /// have no row are ignored. Example: rows {3, 5, 7}, current {5, 9}, grid selection row 1 (id 5)
  /// gives {5} on both sides, so it returns true.
  /// </summary>
  private bool GridShowsSelection()
  {
    var rows = ViewModel.data;
    var gridIds = new HashSet<int>(EdgeGrid.SelectedRows
      .Where(i => i >= 0 && i < rows.Count)
      .Select(i => rows[i].Id));
    return gridIds.SetEquals(rows.Select(r => r.Id).Where(ViewModel.CurrentDotIndices.Contains));
  }

  void InitLayout(RhinoDoc Doc)
  {
    const bool showBorder = true;
    const int expanderContentIndent = 0;

    // Multiple selection lets several edges be selected at once; EdgeGridSelectedRowsChanged
    // passes them to the view model with SetSelectionRange.
    EdgeGrid = new GridView { Border = BorderType.None, AllowColumnReordering = true, AllowMultipleSelection = true };

    var addButton = new ImageButton(ResourceIds.PlusCircleSvg, ResourceIds.PlusCircleGraySvg, LocalizeString("Add Selected Objects", 2824))
    {
      Command = ViewModel.AddObjectsCommand, CanFocus = true
    };
    var removeObjectsButton = new ImageButton(ResourceIds.RemoveObjectsSvg, ResourceIds.RemoveObjectsGraySvg, LocalizeString("Remove Selected Objects", 2825))
    {
      Command = ViewModel.RemoveObjectsCommand, CanFocus = true
    };
    var removeAllButton = new ImageButton(ResourceIds.Svg_namedItemDeleteHotSvg, ResourceIds.Svg_namedItemDeleteGraySvg, LocalizeString("Remove All Objects", 1494))
    {
      Command = ViewModel.RemoveAllObjectsCommand, CanFocus = true
    };
    var restoreDefaultsButton = new ImageButton(ResourceIds.Svg_namedItemRestoreHotSvg, ResourceIds.Svg_namedItemRestoreGraySvg, LocalizeString("Restore Defaults", 2827));
    // After the profile reset, both segmented buttons are moved back to the view model's restored
    // values before the full invalidate.
    restoreDefaultsButton.Click += (_, _) => { ViewModel.ResetProfileToDefault();
    
      displayOptions.SelectedIndex = _displayOptionsList.IndexOf(ViewModel.labelsOrGraph);
      continuityOptions.SelectedIndex = _continuityOptionsList.IndexOf(ViewModel.DotMode);
      TotalInvalidate();
    };
    restoreDefaultsButton.BindDataContext(r => r.Enabled, (GlobalEdgeContinuityViewModel m) => m.CanRestoreDefaults);
    restoreDefaultsButton.CanFocus = true;
    
    var helpButton = new ImageButton(ResourceIds.Svg_namedItemHelpSvg, LocalizeString("Help", 2828));
    helpButton.CanFocus = true;
    helpButton.Click += (s, e) => CallForHelp();

    var globalButtonLayout = new TopRowButtonLayout
    {
      ItemPadding = Padding.Empty,
      Items = { addButton, removeObjectsButton, removeAllButton, restoreDefaultsButton, helpButton }
    };

    const int labelWidth = 100;
    int stepperWidth = 75;
    // Two steppers plus one layout gap, so a paired tolerance and filter row lines up with the
    // single-stepper rows.
    int stepperPairWidth = stepperWidth * 2 + RhinoLayout.Spacing().Width;
    // Integer division: 75 / 2 - 2 = 35 pixels, so two swatches and the 4-pixel gap fit within one
    // stepper width.
    int colorCellWidth = stepperWidth / 2 - 2;

    Control ColorPairCell(Control left, Control right)
      => new TableLayout
      {
        Width = stepperWidth,
        Spacing = new Eto.Drawing.Size(4, 0),
        Rows = { new TableRow(left, right, null) }
      };

    Control FixedWidthDoubleCell(Control min, Control max)
      => new TableLayout
      {
        Width = stepperPairWidth,
        Spacing = RhinoLayout.Spacing(),
        Rows = { new TableRow(min, max, null) }
      };

    const int textdotHeightMinSize = 8;
    const int textdotHeightMaxSize = 15;

    var zoomLevelSlider = new Rhino.UI.Controls.Slider(this)
    {
      Increment = 1,
      DisplayRange = false,
      Height = 12,
      BallMarker = true,
      DrawBarColor = false,
      ShowSettings = false
    };
    // Integral steps from 0 to 20. ZoomToSphere treats 0 as "do not zoom" and divides the edge
    // length by any higher level.
    zoomLevelSlider.SetMinMax(0, 20);
    zoomLevelSlider.BindDataContext(c => c.Value1, (GlobalEdgeContinuityViewModel m) => (double)m.ZoomLevel);

    zoomLevelSlider.PropertyChanged += ZoomLevel_PropertyChanged;

    var labelSizeLabel = new SecondaryLabel(LocalizeString("Tolerance", 2829));
    var distToleranceLabel = new SecondaryLabel(LocalizeString("Filter", 2830));
    var pass_icon = Icons.TryGet(ResourceIds.CheckPassSvg, new Eto.Drawing.Size(12, 12));
    var fail_icon = Icons.TryGet(ResourceIds.CheckFailSvg, new Eto.Drawing.Size(12, 12));
    var warning_icon = Icons.TryGet(ResourceIds.Svg_WarningSvg, new Eto.Drawing.Size(12, 12));

    var textdotHeightStepper = new NumericUpDownWithUnitParsing(useUnitSuffix: true) { DecimalPlaces = 0, Increment = 1, ShowBorder = showBorder, Width = stepperWidth};
    textdotHeightStepper.BindConditionallyEnabled(s => s.Value, ViewModel, m => m.TextDotHeight);
    // Keeps the text dot height between 8 and 15. Typing 20 sets the value to 15, which raises
    // ValueChanged once more, and that second pass then finds the value in range.
    textdotHeightStepper.ValueChanged += (sender, e) =>
    {
      if (textdotHeightStepper.Value < textdotHeightMinSize)
        textdotHeightStepper.Value = textdotHeightMinSize;
      if (textdotHeightStepper.Value > textdotHeightMaxSize)
        textdotHeightStepper.Value = textdotHeightMaxSize;
    };

    var toggle = new ToggleSwitch();
    toggle.ToolTip = LocalizeString("Toggle Analysis Display",3628);
    toggle.IsOn = true;
    // The switch is bound to ConduitVisible; OnViewModelConduitVisibleChanged reacts to that
    // property to turn the conduit on or off.
    toggle.Bind(c => c.IsOn, ViewModel, m => m.ConduitVisible);
    ViewModel.PropertyChanged += OnViewModelConduitVisibleChanged;

    const int colorTabHeight = 10;
    // The swatch tab is narrower on macOS (15 pixels) than elsewhere (20 pixels).
    int colorTabWidth = Rhino.Runtime.HostUtils.RunningOnOSX ? 15 : 20;
    ColorDrawable g0Color = new ColorDrawable(nameof(GlobalEdgeContinuityViewModel.G0Color), colorTabHeight, colorTabWidth) { FullWidth = true };
    ColorDrawable g1Color = new ColorDrawable(nameof(GlobalEdgeContinuityViewModel.G1Color), colorTabHeight, colorTabWidth){FullWidth = true};
    ColorDrawable g2Color = new ColorDrawable(nameof(GlobalEdgeContinuityViewModel.G2Color), colorTabHeight, colorTabWidth){FullWidth = true};
    ColorDrawable failedColor = new ColorDrawable(nameof(GlobalEdgeContinuityViewModel.FailColor), colorTabHeight, colorTabWidth){FullWidth = true};
    g0Color.BindConditionallyEnabled(c => c.FillColor, ViewModel, m => m.G0Color);
    g1Color.BindConditionallyEnabled(c => c.FillColor, ViewModel, m => m.G1Color);
    g2Color.BindConditionallyEnabled(c => c.FillColor, ViewModel, m => m.G2Color);
    failedColor.BindConditionallyEnabled(c => c.FillColor, ViewModel, m => m.FailColor);

    var g0Label = new SecondaryLabel("G0");
    var g1Label = new SecondaryLabel("G1");
    var g2Label = new SecondaryLabel("G2");
    const int scaleRowLabelWidth = 100;

    var expanderPanel1 = new ExpanderHeader();
    expanderPanel1.ContentIndent = expanderContentIndent;
    expanderPanel1.ContentPanel.Content = new TableLayout
    {
      Padding = RhinoLayout.Padding(),
      Spacing = RhinoLayout.Spacing(),
      Rows =
      {
        new TableRow(null, displayOptions, null)
      }
    };
    expanderPanel1.UseLargeText = false;
    expanderPanel1.Expanded = true;
    expanderPanel1.Collapsible = false;
    expanderPanel1.SetHeaderContent(LocalizeString("Display", 2833));

    continuityOptions.SelectionMode = SegmentedSelectionMode.Single;
    // None gets no segment, so the button only offers the real continuity levels.
    foreach (var source in _continuityOptionsList)
    {
      if (source == ContinuityType.None)
        continue;
      continuityOptions.Items.Add(new ButtonSegmentedItem() { Width = 75, Text = source.ToString() });
    }
    continuityOptions.SelectedIndex = _continuityOptionsList.IndexOf(ViewModel.DotMode);
    // Ignores indexes outside the list, such as -1 when nothing is selected, and writes DotMode
    // only when it differs. Without that check, the PropertyChanged handler below, which sets
    // SelectedIndex back, could run both sides again.
    void updateContinuityOption(object o, EventArgs a)
    {
      var index = continuityOptions.SelectedIndex;
      if (index < 0 || index >= _continuityOptionsList.Count)
        return; // another value
      var sel = _continuityOptionsList[index];
      if (ViewModel.DotMode != sel)
      {
        ViewModel.DotMode = sel;
        TotalInvalidate();
      }
    }
    continuityOptions.SelectedIndexChanged += (o, a) => updateContinuityOption(o, a);
    // Mirrors DotMode and labelsOrGraph changes made elsewhere, such as a profile reset, back onto
    // the two segmented buttons, again only when the index differs.
    ViewModel.PropertyChanged += (o, a) =>
    {
      if (a.PropertyName.Equals("DotMode"))
      {
        var index = _continuityOptionsList.IndexOf(ViewModel.DotMode);
        if (continuityOptions.SelectedIndex != index)
          continuityOptions.SelectedIndex = index;
      }
      else if (a.PropertyName.Equals("labelsOrGraph"))
      {
        var index = _displayOptionsList.IndexOf(ViewModel.labelsOrGraph);
        if (displayOptions.SelectedIndex != index)
          displayOptions.SelectedIndex = index;
      }
    };

    // Switching between labels and graph only redraws the views; unlike a continuity change, it
    // does not recompute the data.
    void updateLabelsOrGraphOption(Object o, EventArgs a)
    {
      var index = displayOptions.SelectedIndex;
      if (index < 0 || index >= _displayOptionsList.Count)
        return; // another value
      var sel = _displayOptionsList[index];
      if (!Equals(ViewModel.labelsOrGraph, sel))
      {
        ViewModel.labelsOrGraph = sel;
        ViewModel.Doc.Views.Redraw();
      }
    }
    displayOptions.SelectedIndexChanged += (o, a) => updateLabelsOrGraphOption(o, a);

    displayOptions.SelectionMode = SegmentedSelectionMode.Single;
    foreach (ConduitItems value in _displayOptionsList)
    {
      displayOptions.Items.Add(new ButtonSegmentedItem { Width = 75, Text = value.ToFriendlyString() });
    }
    // Setting the index here, after the handler is attached, raises SelectedIndexChanged, but the
    // Equals check means nothing is written when the value already matches.
    displayOptions.SelectedIndex = _displayOptionsList.IndexOf(ViewModel.labelsOrGraph);
    var expanderPanel2 = new ExpanderHeader();
    expanderPanel2.ContentIndent = expanderContentIndent;
    expanderPanel2.ContentPanel.Content = new TableLayout
    {
      Padding = RhinoLayout.Padding(),
      Spacing = RhinoLayout.Spacing(),
      Rows =
      {
        new TableRow(null, continuityOptions, null)
      }
    };
    expanderPanel2.UseLargeText = false;
    expanderPanel2.Expanded = true;
    expanderPanel2.Collapsible = false;
    expanderPanel2.SetHeaderContent(LocalizeString("Evaluate", 2834));

    var graphScaleStepper = new NumericUpDownWithUnitParsing(useUnitSuffix: true) { DecimalPlaces = 2, MinValue = 0.01, MaxValue = 2e6, Increment = 0.1, ShowBorder = showBorder, Width = stepperWidth};
    graphScaleStepper.BindConditionallyEnabled(r => r.Value, ViewModel, m => m.GraphScale);
    // Ties the step size to a tenth of the current value, e.g. a scale of 5.0 steps by 0.5 and 0.2
    // by 0.02, so each click changes it by a similar proportion.
    void SoftReset(object s, EventArgs e) => graphScaleStepper.Increment = graphScaleStepper.Value / 10;
    graphScaleStepper.ValueChanged += SoftReset;

    var sampleCountStepper = new NumericUpDownWithUnitParsing(useUnitSuffix: true){ Increment = 10, DecimalPlaces = 0, ShowBorder = showBorder, Width = stepperWidth, ValueUpdateMode = NumericUpDownWithUnitParsingUpdateMode.Increments | NumericUpDownWithUnitParsingUpdateMode.Decimals };
    sampleCountStepper.BindConditionallyEnabled(s => s.Value, ViewModel, m => m.Samples);
    // The cast to int drops any fractional part before ClampSamples, and the stepper is written
    // only when the result differs, so the next ValueChanged stops the loop.
    void ClampSampleCount(object s, EventArgs e)
    {
      var clamped = GlobalEdgeContinuityViewModel.ClampSamples((int)sampleCountStepper.Value);
      if (sampleCountStepper.Value != clamped)
        sampleCountStepper.Value = clamped;
    }
    sampleCountStepper.ValueChanged += ClampSampleCount;

    NumericUpDownWithUnitParsing wireThicknessStepper = new NumericUpDownWithUnitParsing(useUnitSuffix: true) { DecimalPlaces = 0, MinValue = 1, MaxValue = 8, Increment = 1, ShowBorder = showBorder, Width = stepperWidth};
    wireThicknessStepper.BindConditionallyEnabled(r => r.Value, ViewModel, vm => vm.WireThickness);

    var settingsLabelTable = new TableLayout(
      new TableRow(FixedWidthCell(new SecondaryLabel(LocalizeString("Graph Scale", 2835)), labelWidth), null, FixedWidthCell(graphScaleStepper, stepperWidth)),
      new TableRow(FixedWidthCell(new SecondaryLabel(LocalizeString("Sample Count", 2836)), labelWidth), null, FixedWidthCell(sampleCountStepper, stepperWidth)),
      new TableRow(FixedWidthCell(new SecondaryLabel(LocalizeString("Textdot Size", 2837)), labelWidth), null, FixedWidthCell(textdotHeightStepper, stepperWidth)),
      new TableRow(FixedWidthCell(new SecondaryLabel(LocalizeString("Wire Thickness", 2838)), labelWidth), null, FixedWidthCell(wireThicknessStepper, stepperWidth))
    )
    {
      Spacing = RhinoLayout.Spacing()
    };

    var scalePreviewTable = new TableLayout
    {
      Spacing = RhinoLayout.Spacing(),
      Rows =
      {
        new TableRow(FixedWidthCell(null, scaleRowLabelWidth), null, ColorPairCell(FixedWidthCell(pass_icon, colorCellWidth), FixedWidthCell(fail_icon, colorCellWidth))),
        new TableRow(FixedWidthCell(g0Label, scaleRowLabelWidth), null, ColorPairCell(FixedWidthCell(colorPanel(g0Color), colorCellWidth), FixedWidthCell(colorPanel(failedColor), colorCellWidth))),
        new TableRow(FixedWidthCell(g1Label, scaleRowLabelWidth), null, ColorPairCell(FixedWidthCell(colorPanel(g1Color), colorCellWidth), null)),
        new TableRow(FixedWidthCell(g2Label, scaleRowLabelWidth), null, ColorPairCell(FixedWidthCell(colorPanel(g2Color), colorCellWidth), null))
      }
    };

    var displaySettingsHeader = new ExpanderHeader();
    var expanderPanel3 = displaySettingsHeader.ContentPanel;
    expanderPanel3.Content = new TableLayout
    {
      Padding = RhinoLayout.Padding(),
      Spacing = RhinoLayout.Spacing(),
      Rows =
      {
        new TableRow(settingsLabelTable),
        new TableRow(scalePreviewTable)
      }
    };
    displaySettingsHeader.UseLargeText = false;
    displaySettingsHeader.Expanded = ViewModel.DisplaySettingsExpanded;
    displaySettingsHeader.SetHeaderContent(LocalizeString("Display Settings", 2839));
    // Stores the expanded state in the view model so the section opens the same way when the panel
    // is built again.
    displaySettingsHeader.ExpandedChanged += (s, e) => ViewModel.DisplaySettingsExpanded = displaySettingsHeader.Expanded;

    var dTolStepper = new NumericUpDownWithUnitParsing(useUnitSuffix: true) { DecimalPlaces = 4, MinValue = 0, MaxValue = 100, Increment = 0.0001, ShowBorder = showBorder, Width = stepperWidth};
    dTolStepper.ValueUpdateMode = NumericUpDownWithUnitParsingUpdateMode.Increments | NumericUpDownWithUnitParsingUpdateMode.Decimals;
    dTolStepper.BindConditionallyEnabled(r => r.Value, ViewModel, m => m.DTol);
    var G0MaxStepper = new NumericUpDownWithUnitParsing(useUnitSuffix: true) { Value = ViewModel.DMax, DecimalPlaces = 3, MinValue = 0.005, MaxValue = 10000, Increment = 0.001, ShowBorder = showBorder, Width = stepperWidth};
    G0MaxStepper.ValueUpdateMode = NumericUpDownWithUnitParsingUpdateMode.Increments | NumericUpDownWithUnitParsingUpdateMode.Decimals;
    G0MaxStepper.BindConditionallyEnabled(r => r.Value, ViewModel, m => m.DMax);
    var aTolStepper = new NumericUpDownWithUnitParsing(useUnitSuffix: true) { Value = ViewModel.ATol, DecimalPlaces = 3, MinValue = 0.001, MaxValue = 90.0, Increment = 0.01, ShowBorder = showBorder, Width = stepperWidth};
    aTolStepper.ValueUpdateMode = NumericUpDownWithUnitParsingUpdateMode.Increments | NumericUpDownWithUnitParsingUpdateMode.Decimals;
    aTolStepper.BindConditionallyEnabled(r => r.Value, ViewModel, m => m.ATol);
    var aMaxStepper = new NumericUpDownWithUnitParsing(useUnitSuffix: true) { Value = ViewModel.AMax, DecimalPlaces = 1, MinValue = 1, MaxValue = 90.0, Increment = 0.1, ShowBorder = showBorder, Width = stepperWidth};
    aMaxStepper.BindConditionallyEnabled(r => r.Value, ViewModel, m => m.AMax);
    var cRTolStepper = new NumericUpDownWithUnitParsing(useUnitSuffix: true) { Value = ViewModel.CRTol, DecimalPlaces = 3, MinValue = 0.000, MaxValue = 1.0, Increment = 0.001, ShowBorder = showBorder, Width = stepperWidth};
    cRTolStepper.ValueUpdateMode = NumericUpDownWithUnitParsingUpdateMode.Increments | NumericUpDownWithUnitParsingUpdateMode.Decimals;
    cRTolStepper.BindConditionallyEnabled(r => r.Value, ViewModel, m => m.CRTol);

    var cRMaxStepper = new NumericUpDownWithUnitParsing(useUnitSuffix: true) { Value = ViewModel.CRMax, DecimalPlaces = 3, MinValue = 0.001, MaxValue = 1.0, Increment = 0.001, ShowBorder = showBorder, Width = stepperWidth};
    cRMaxStepper.BindConditionallyEnabled(r => r.Value, ViewModel, m => m.CRMax);
    // The lower bound is 1 / 2^32, about 2.3e-10, which keeps the flat radius strictly positive.
    var flatRadiusStepper = new NumericUpDownByOrderOfMagnitude { Value = ViewModel.FlatRadius, MinValue = 1 / Math.Pow(2, 32), MaxValue = double.MaxValue, Width = stepperWidth, ShowBorder = showBorder};
    flatRadiusStepper.BindConditionallyEnabled(r => r.Value, ViewModel, vm => vm.FlatRadius);
    flatRadiusStepper.ValueUpdateMode = NumericUpDownWithUnitParsingUpdateMode.Increments | NumericUpDownWithUnitParsingUpdateMode.Decimals;

    var g0Label2 = new SecondaryLabel("G0")
    {
      ToolTip = LocalizeString("Distance in model units. Distances larger than the G0 tolerance\nwill not be considered positional continuous.", 2727)
    };

    var g1Label2 = new SecondaryLabel("G1")
    {
      ToolTip = LocalizeString("Angle in degrees. Angles larger than the G1 tolerance\nwill not be considered tangency continuous.", 3397)
    };
    var g2Label2 = new SecondaryLabel("G2")
    {
      ToolTip = LocalizeString("Relative curvature. Curvature differences larger than the\nG2 tolerance will not be considered curvature continuous.", 3398)
    };
    var flatLabel = new SecondaryLabel(LocalizeString("Flat", 3399))
    {
      ToolTip = LocalizeString("A radius of curvature that is equal or larger than the flat radius\nwill be interpreted as flat (that is, having zero curvature).", 3400)
    };
    var warningCell = new Panel()
    {
      Content = warning_icon,
      Padding = new Padding(0, 0, 20, 0)
    };
    // The warning icon shows only while the G0 filter value is above 1, and the ValueChanged
    // handler below keeps it updated.
    warningCell.Visible = G0MaxStepper.Value > 1;
    warningCell.ToolTip = LocalizeString("Warning: Keep G0 Filter value as small as possible! Values larger than 1 can lead to incorrect evaluation results. Preferably, keep this value smaller than your smallest feature.",2041);

    void UpdateWarningVisibility(object s, EventArgs e) =>
      warningCell.Visible = G0MaxStepper.Value > 1;
    G0MaxStepper.ValueChanged += UpdateWarningVisibility;
    
    var evaluationSettingsHeader = new ExpanderHeader();
    var evaluationSettingsLayout = new TableLayout(
       new TableRow(FixedWidthCell(null, 40), null, FixedWidthDoubleCell(FixedWidthCell(labelSizeLabel, stepperWidth), FixedWidthCell(new TableLayout( //Hack to create a table inside a table cell
         new TableRow(
        distToleranceLabel, null, warningCell
        )), stepperWidth))),
       new TableRow(FixedWidthCell(g0Label2, 40), null, FixedWidthDoubleCell(FixedWidthCell(dTolStepper, stepperWidth), FixedWidthCell(G0MaxStepper, stepperWidth))),
       new TableRow(FixedWidthCell(g1Label2, 40), null, FixedWidthDoubleCell(FixedWidthCell(aTolStepper, stepperWidth), FixedWidthCell(aMaxStepper, stepperWidth))),
       new TableRow(FixedWidthCell(g2Label2, 40), null, FixedWidthDoubleCell(FixedWidthCell(cRTolStepper, stepperWidth), FixedWidthCell(cRMaxStepper, stepperWidth))),
       new TableRow(FixedWidthCell(flatLabel, 40), null, FixedWidthDoubleCell(FixedWidthCell(flatRadiusStepper, stepperWidth),""))
     )
     {
       Padding = RhinoLayout.Padding(),
       Spacing = RhinoLayout.Spacing()
     };
    evaluationSettingsHeader.ContentPanel.Content = evaluationSettingsLayout;
    evaluationSettingsHeader.UseLargeText = false;
    evaluationSettingsHeader.Expanded = ViewModel.EvaluationSettingsExpanded;
    evaluationSettingsHeader.SetHeaderContent(LocalizeString("Evaluation Settings", 2845));
    // Records the expanded state of the evaluation section in the view model, the same way as the
    // display section.
    evaluationSettingsHeader.ExpandedChanged += (s, e) => ViewModel.EvaluationSettingsExpanded = evaluationSettingsHeader.Expanded;

    //Grid

    var gridViewColumnData = new List<(string header, Eto.Forms.IIndirectBinding<string> binding)>
    {
      (header: LocalizeString("Edge", 2046), binding: Binding.Property<EvalRow, string>(r => r.IdText)),
      (header: LocalizeString("G0", 2047), binding: Binding.Property<EvalRow, string>(r => r.DistText)),
      (header: LocalizeString("G1", 2063), binding: Binding.Property<EvalRow, string>(r => r.TanText)),
      (header: LocalizeString("G2", 2126), binding: Binding.Property<EvalRow, string>(r => r.RelText)),
    };
    // Column positions matter: OnColumnHeaderClick picks the sort key by index, so 0 is the edge
    // id, 1 distance, 2 tangency and 3 relative curvature.
    var i = 0;
    foreach (var c in gridViewColumnData)
    {
      EdgeGrid.Columns.Add(new GridColumn
      {
        DataCell = new Eto.Forms.TextBoxCell { Binding = gridViewColumnData[i].binding },
        HeaderText = c.header,
        Sortable = true,
        Visible = true,
        MinWidth = 30,
      });
      i++;
    }

    var goodEdgeToggle = new CheckBox { Text = LocalizeString("Show Good Edges", 2846) };
    // Two-way binding writes the checkbox into ShowGoodEdges. The extra CheckedChanged handler
    // then redraws and recomputes so the change shows up in the results.
    goodEdgeToggle.CheckedBinding.BindDataContext((GlobalEdgeContinuityViewModel m) => m.ShowGoodEdges, DualBindingMode.TwoWay);
    goodEdgeToggle.CheckedChanged += (a, b) => TotalInvalidate();
    var filteredEdgeToggle = new CheckBox { Text = LocalizeString("Show Filtered G1 and G2 Edges", 2847) };
    filteredEdgeToggle.CheckedBinding.BindDataContext((GlobalEdgeContinuityViewModel m) => m.ShowFiltered, DualBindingMode.TwoWay);
    filteredEdgeToggle.CheckedChanged += (a, b) => TotalInvalidate();

    var zoomSliderLabel = new SecondaryLabel(LocalizeString("Zoom for Selected Edge", 2848));
    

    var expanderPanel = new ExpanderHeader();
    expanderPanel.ContentIndent = expanderContentIndent;
    expanderPanel.ContentPanel.Content = new TableLayout
    {
      Spacing = RhinoLayout.Spacing(),
      Rows =
      {
        new TableRow(new TableCell(new TableLayout
        {
          Padding = new Padding(11,0,0,0),
          Spacing = RhinoLayout.Spacing(),
          Rows =
          {
            new TableRow(goodEdgeToggle),
            new TableRow(filteredEdgeToggle),
            new TableRow(zoomSliderLabel),
            new TableRow(zoomLevelSlider),
          }
        } as Control)),
        new TableRow(EdgeGrid)
      }
    };
    expanderPanel.UseLargeText = false;
    expanderPanel.Expanded = true;
    expanderPanel.Collapsible = false;
    expanderPanel.SetHeaderContent(LocalizeString("Results", 2849));
    //mainContentPanel
    var dynamicLayout = new DynamicLayout { Padding = RhinoLayout.Padding(RhinoLayout.PaddingType.Small), DefaultSpacing = new Eto.Drawing.Size(6, 4) };
    dynamicLayout.BeginVertical();
    dynamicLayout.AddRow(expanderPanel1);
    dynamicLayout.EndVertical();
    dynamicLayout.BeginVertical();
    dynamicLayout.AddRow(expanderPanel2);
    dynamicLayout.EndVertical();
    dynamicLayout.BeginVertical();
    dynamicLayout.AddRow(displaySettingsHeader);
    dynamicLayout.EndVertical();
    dynamicLayout.BeginVertical();
    dynamicLayout.AddRow(evaluationSettingsHeader);
    dynamicLayout.EndVertical();
    // An empty row between the settings sections and the Results section.
    dynamicLayout.AddRow(null);
    dynamicLayout.BeginVertical();
    dynamicLayout.AddRow(expanderPanel);
    dynamicLayout.EndVertical();
    mainContentPanel = new Panel
    {
      Content = dynamicLayout
    };

    var layout = new DynamicLayout
    {
      DefaultSpacing = new Eto.Drawing.Size(6, 4)
    };
    // The null rows above and below take the spare height, so the toggle stays centered next to
    // the button row.
    var verticalButtonsLayout = new TableLayout //used to align the toggle switch vertically
    {
      Padding = new Padding(0, 5, 0, 0),
      Rows = {
        (TableRow)null,
        new TableRow(null, new TableCell(toggle, false)),
        (TableRow)null
      }
    };
    layout.AddRow(new StackLayout
    {
      Orientation = Orientation.Horizontal,
      Padding = new Padding(5, 5, 10, 5),
      Spacing = 4,
      VerticalContentAlignment = VerticalAlignment.Stretch,
      Items = { new StackLayoutItem(globalButtonLayout, true), verticalButtonsLayout }
    });
    layout.AddRow(mainContentPanel);
    Content = layout;
  }

  /// <summary>
  /// The slider value is truncated to an int. The viewport only zooms again when exactly one dot is
  /// selected, because ZoomToSphere targets a single dot.
  /// </summary>
  void ZoomLevel_PropertyChanged(object sender, PropertyChangedEventArgs e)
  {
    if (e.PropertyName == "Value1" && sender is Rhino.UI.Controls.Slider slider)
    {
      ViewModel.ZoomLevel = (int)slider.Value1;
      if (ViewModel.CurrentDotIndices.Count == 1)
      {
        ZoomToSphere(ViewModel.CurrentDotIndices.First());
      }
    }
  }
  /// <summary>
  /// Responds only to ConduitVisible, and not while closing, before the conduit exists or after
  /// disposal. When the conduit is turned off, every dot's UI marker is hidden as well before the
  /// full invalidate.
  /// </summary>
  void OnViewModelConduitVisibleChanged(
          object sender, PropertyChangedEventArgs e)
  {
    if (e.PropertyName != nameof(GlobalEdgeContinuityViewModel.ConduitVisible)
        || _closing || Conduit == null || IsDisposed)
      return;
    Conduit.Enabled = ViewModel.ConduitVisible;
    if (!Conduit.Enabled)
      foreach (var dot in ViewModel.EvaluationDots)
        dot.UIDot.Visible = false;
    TotalInvalidate();
  }

  void GridInit(RhinoDoc Doc)
  {
    // The grid shows ViewModel.data directly, so sorting or changing that collection changes what
    // the grid displays.
    EdgeGrid.DataStore = ViewModel.data;
    EdgeGrid.ColumnHeaderClick += OnColumnHeaderClick;
    EdgeGrid.SelectedRowsChanged += EdgeGridSelectedRowsChanged;

  }
  /// <summary>
  /// Ignores the selection changes that code makes. For a user selection it collects the ids of the
  /// selected rows: none clears the view model's selection, one selects it and zooms to it, and
  /// several are passed as a range. _selectionFromGrid stays set during these calls so the
  /// CurrentDotIndices handler only redraws.
  /// </summary>
  private void EdgeGridSelectedRowsChanged(object sender, EventArgs e)
  {
    if (_restoringGridSelection)
      return;
    _selectionFromGrid = true;
    try
    {
      var selectedId = EdgeGrid.SelectedItems.OfType<EvalRow>().Select(r => r.Id).ToList();
      if (selectedId.Count == 0)
      {
        ViewModel.ClearSelection();
        Doc.Views.Redraw();
        return;
      }
      if (selectedId.Count == 1)
      {
        ViewModel.SetSelection(selectedId[0]);
        ZoomToSphere(selectedId[0]);
      }
      else
        ViewModel.SetSelectionRange(selectedId);
      Doc.Views.Redraw();
    }
    catch (Exception ex)
    {
      // Exceptions are swallowed here; the message is written to the command line only when a
      // debugger is attached and RhinoApp.IsLoggedInAsTelteRaUser is true.
      if (Debugger.IsAttached && RhinoApp.IsLoggedInAsTelteRaUser)
        RhinoApp.WriteLine(ex.Message);
    }
    finally
    {
      _selectionFromGrid = false;
    }
  }

  private void OnColumnHeaderClick(object sender, GridColumnEventArgs e)
  {
    var columnIndex = EdgeGrid.Columns.IndexOf(e.Column);

    // Metric columns sort in descending order (y compared with x), so the largest deviation comes
    // first. Any other column sorts by id in ascending order.
    Comparison<EvalRow> comparisonLambda = columnIndex switch
    {
      1 => (x, y) => y.Dist.CompareTo(x.Dist),
      2 => (x, y) => y.Tan.CompareTo(x.Tan),
      3 => (x, y) => y.Rel.CompareTo(x.Rel),
      _ => (x, y) => x.Id.CompareTo(y.Id)
    };
    // Sorting can move or drop the grid selection, so its events are suppressed and the selection
    // is then rebuilt from CurrentDotIndices at the new row positions.
    _restoringGridSelection = true;
    try
    {
      ViewModel.data.Sort = comparisonLambda;
    }
    finally
    {
      _restoringGridSelection = false;
    }
    SelectDots(ViewModel.CurrentDotIndices);
  }

  /// <summary>
  /// Negative ids and ids with no matching dot are ignored. The target is the worst point for the
  /// current continuity mode, with G0 used for any other mode.
  /// </summary>
  private void ZoomToSphere(int value)
  {
    if (value < 0) return;

    var currentDot = ViewModel.EvaluationDots.FirstOrDefault(d => d.id == value);
    if (currentDot == null) return;
    Point3d targetPoint = ViewModel.DotMode switch
    {
      ContinuityType.G0 => currentDot.MaxG0,
      ContinuityType.G1 => currentDot.MaxG1,
      ContinuityType.G2 => currentDot.MaxG2,
      _ => currentDot.MaxG0
    };
    // The sphere radius is the edge length divided by the zoom level, e.g. a 40-unit edge at level
    // 4 gives radius 10, so higher levels zoom in closer. Level 0 skips the zoom, which also
    // avoids dividing by zero.
    if (ViewModel.ZoomLevel > 0)
    {
      var targetVolume = new Sphere(targetPoint, currentDot.Edge.GetLength() / ViewModel.ZoomLevel);
      Doc.Views.ActiveView.ActiveViewport.ZoomBoundingBox(targetVolume.BoundingBox);
    }
    Doc.Views.Redraw();
  }
}
