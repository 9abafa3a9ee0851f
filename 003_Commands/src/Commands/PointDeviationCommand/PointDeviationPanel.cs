/*
 * Builds a dockable Rhino panel for a point deviation analysis and binds its controls to a
 * per-document PointDeviationViewModel kept in the document's RuntimeData. The three threshold
 * text boxes filter keystrokes with a numeric pattern. Each accepted change recomputes the medium
 * and high band labels and then pushes values into the view model through ValidateEditValues and
 * PrivateUpdateViewModel. Start puts the panel into running mode with SetMode(false, ...) and runs
 * the _PointDeviation command, going back to idle if the command does not succeed. Stop and panel
 * closing call Finish on the view model and return to idle, while showing and hiding the panel
 * toggle the view model's Display and redraw the views.
 */
using System;
using System.Runtime.InteropServices;
using Eto.Drawing;
using Eto.Forms;
using Rhino;
using Rhino.ApplicationSettings;
using Rhino.UI;
using Rhino.UI.Controls;
using Rhino.UI.Internal.TabPanels.Controls;

namespace Commands.Commands.PointDeviationCommand
{
  /// <summary>
  /// Panel for the PointDeviation Eto control.
  /// </summary>
  [Guid("717D8D14-8A49-4720-A71C-986BA8224671")]
  [RhinoPanelStyle(PanelStyles.Dockbar)]
  public class PointDeviationPanel : Panel, IPanel, IHelp
  {
    /// <summary>
    /// Proximity angle and hair scale edits have no binding; the constructor sets their values once
    /// from the view model, and PrivateUpdateViewModel copies them back.
    /// </summary>
    private NumericUpDownWithUnitParsing ProximityAngleEdit;
    private NumericUpDownWithUnitParsing HairScaleEdit;
    /// <summary>
    /// Curve divisions and surface minimum point count are bound to the view model through
    /// ValueBinding.
    /// </summary>
    private NumericUpDownWithUnitParsing CurveDivisionsEdit;
    private NumericUpDownWithUnitParsing SurfaceMinPointCountEdit;
    /// <summary>
    /// Threshold text boxes bound to the view model's text properties; SetEditColors colors them
    /// from the view model's numeric values.
    /// </summary>
    private TextBox goodDistanceTextBox;
    private TextBox badDistanceTextBox;
    private TextBox ignoreDistanceTextBox;
    /// <summary>
    /// Show the lower bounds of the low, medium and high bands; CalculateValues fills them, and the
    /// low label mirrors the good distance text.
    /// </summary>
    private Label LowDistanceLabel;
    private Label MediumDistanceLabel;
    private Label HighDistanceLabel;
    /// <summary>
    /// SetMode keeps Start enabled exactly when Stop and Copy are disabled.
    /// </summary>
    private ImageButton ButtonStartAnalysis;
    private ImageButton ButtonStopAnalysis;
    private ImageButton ButtonCopyToClipboard;
    private ImageButton ButtonHelp;

    /// <summary>
    /// The panel id.
    /// </summary>
    public static System.Guid PanelId => typeof(PointDeviationPanel).GUID;

    /// <summary>
    /// Returns the panel of the given document.
    /// </summary>
    public static PointDeviationPanel FromDocument(uint documentSerialNumber)
    {
      // Looks up this panel type's instance for the document with that serial number.
      return Panels.GetPanel<PointDeviationPanel>(documentSerialNumber);
    }

    /// <summary>
    /// Large spacing shared by the distance table and the settings table.
    /// </summary>
    private RhinoLayout.SpacingType SpacingType => RhinoLayout.SpacingType.Large;

    private Size LayoutSpacing => RhinoLayout.Spacing(SpacingType);

    /// <summary>
    /// Creates the panel for the given document.
    /// </summary>
    public PointDeviationPanel(uint documentRuntimeSerialNumber)
    {
      // Created before any handler is wired, so CalculateValues, which the text boxes' TextChanged
      // handlers call, finds them non-null.
      LowDistanceLabel    = new Label { Text = "" };
      MediumDistanceLabel = new Label { Text = "" };
      HighDistanceLabel   = new Label { Text = "" };
      ButtonStartAnalysis = new ImageButton();
      ButtonStopAnalysis = new ImageButton();
      ButtonCopyToClipboard = new ImageButton();
      ButtonHelp = new ImageButton();

      #region Buttons
      ButtonStartAnalysis = new ImageButton(Rhino.Resources.ResourceIds.PlusCircleSvg, Rhino.Resources.ResourceIds.PlusCircleGraySvg, Localization.LocalizeString("Start Analysis", 2942))
      { CanFocus = true };
      ButtonStartAnalysis.Click += (sender, e) => OnStartAnalysis();

      // Stop and Copy begin disabled, matching the idle state that SetMode(true, ...) sets later.
      ButtonStopAnalysis = new ImageButton(Rhino.Resources.ResourceIds.Svg_namedItemDeleteHotSvg, Rhino.Resources.ResourceIds.Svg_namedItemDeleteGraySvg, Localization.LocalizeString("Stop Analysis", 2943))
      { CanFocus = true, Enabled = false };
      ButtonStopAnalysis.Click += (sender, e) => OnStopAnalysis();

      ButtonCopyToClipboard = new ImageButton(Rhino.Resources.ResourceIds.Svg_namedItemCopyHotSvg, Rhino.Resources.ResourceIds.Svg_namedItemCopyGraySvg, Localization.LocalizeString("Copy Results to Clipboard", 2944))
      { Enabled = false };
      ButtonCopyToClipboard.Click += (sender, e) => OnCopy();

      ButtonHelp = new ImageButton(Rhino.Resources.ResourceIds.Svg_namedItemHelpSvg, Localization.LocalizeString("Help", 2945))
      { CanFocus = true };
      // Opens the relative help path held by HelpUrl.
      ButtonHelp.Click += (sender, e) => RhinoHelp.Show(HelpUrl);
      #endregion

      // The view model is stored in the document's RuntimeData under its type, so panels for the
      // same document share one instance, and the factory runs only when none is stored yet. If no
      // document has that serial number, viewModel is null.
      var viewModel = RhinoDoc
        .FromRuntimeSerialNumber(documentRuntimeSerialNumber)
        ?.RuntimeData.GetValue(typeof(PointDeviationViewModel),
          rhinoDoc => new PointDeviationViewModel(rhinoDoc.RuntimeSerialNumber)) as PointDeviationViewModel;

      // Every BindDataContext call below resolves against this view model, and the event handlers
      // fetch it back from DataContext.
      DataContext = viewModel;

      #region Drawables
      // Each swatch gets the name of a view model color property and is sized 30 by 20, stretched
      // to its cell width.
      var colorBad = NewColorDrawable("BadColor");
      var colorHigh = NewColorDrawable("HighColor");
      var colorMedium = NewColorDrawable("MediumColor");
      var colorLow = NewColorDrawable("LowColor");
      var colorGood = NewColorDrawable("GoodColor");

      var ignore = new Label { Text = Localization.LocalizeString("Ignore", 2946) };
      var bad = new Label { Text = Localization.LocalizeString("Bad", 2947) };
      var high = new Label { Text = Localization.LocalizeString("High", 2948) };
      var medium = new Label { Text = Localization.LocalizeString("Medium", 2949) };
      var low = new Label { Text = Localization.LocalizeString("Low", 2950) };
      var good = new Label { Text = Localization.LocalizeString("Good", 2951) };
      #endregion

      #region Settings
      var isMacOs = Rhino.Runtime.HostUtils.RunningOnOSX;

      // Each computed label sits in its own one-row table with an empty second cell, so it fills
      // the column that holds the text boxes in the neighboring rows.
      var dummyHigh = new TableLayout { Rows = { new TableRow(HighDistanceLabel, null) } };
      var dummyMedium = new TableLayout { Rows = { new TableRow(MediumDistanceLabel, null) } };
      var dummyLow = new TableLayout { Rows = { new TableRow(LowDistanceLabel, null) } };

      #region Distances/Colors - Edits
      goodDistanceTextBox = new TextBox();
      goodDistanceTextBox.BindDataContext(c => c.Text, (PointDeviationViewModel m) => m.GoodDistanceText);
      goodDistanceTextBox.TextChanging += (sender, e) =>
      {
        // Regular expression that matches any string that represents a valid double value
        var pattern = @"^-?(?:\d+\.?\d*|\.\d+)(?:[eE][-+]?\d*)?$";
        // Cancelling rejects the keystroke and keeps the previous text. "2.5", ".5" and "3e" pass,
        // while "", "." and a lone "-" fail, so the box can never be cleared completely.
        if (!System.Text.RegularExpressions.Regex.IsMatch(e.NewText, pattern))
          e.Cancel = true;
      };

      // Each accepted edit recomputes the band labels and then writes the texts to the view model.
      // CalculateValues reads the boxes directly, so it does not wait for the binding.
      goodDistanceTextBox.TextChanged     += (sender, e) => { CalculateValues(); UpdateViewModel();  };
      // Normalizes on leaving the box, e.g. "0.0005" becomes "5E-04" and "1.50" becomes "1.5".
      goodDistanceTextBox.LostFocus       += (s, e)      => goodDistanceTextBox.Text = FormatDistanceText(goodDistanceTextBox.Text);

      // Same keystroke filter, recompute and normalize steps as the good distance box.
      badDistanceTextBox = new TextBox();
      badDistanceTextBox.BindDataContext(c => c.Text, (PointDeviationViewModel m) => m.BadDistanceText);
      badDistanceTextBox.TextChanging += (s, e) =>
      {
        // Regular expression that matches any string that represents a valid double value
        var pattern = @"^-?(?:\d+\.?\d*|\.\d+)(?:[eE][-+]?\d*)?$";
        if (!System.Text.RegularExpressions.Regex.IsMatch(e.NewText, pattern))
          e.Cancel = true;
      };

      badDistanceTextBox.TextChanged      += (sender, e) => { CalculateValues(); UpdateViewModel();  };
      badDistanceTextBox.LostFocus        += (s, e)      => badDistanceTextBox.Text = FormatDistanceText(badDistanceTextBox.Text);

      // Same keystroke filter, recompute and normalize steps as the good distance box.
      ignoreDistanceTextBox = new TextBox();
      ignoreDistanceTextBox.BindDataContext(c => c.Text, (PointDeviationViewModel m) => m.IgnoreDistanceText);
      ignoreDistanceTextBox.TextChanging += (sender, e) =>
      {
        // Regular expression that matches any string that represents a valid double value
        var pattern = @"^-?(?:\d+\.?\d*|\.\d+)(?:[eE][-+]?\d*)?$";
        if (!System.Text.RegularExpressions.Regex.IsMatch(e.NewText, pattern))
          e.Cancel = true;
      };

      ignoreDistanceTextBox.TextChanged   += (sender, e) => { CalculateValues(); UpdateViewModel();  };
      ignoreDistanceTextBox.LostFocus     += (s, e)      => ignoreDistanceTextBox.Text = FormatDistanceText(ignoreDistanceTextBox.Text);

      var distanceColorLayout = new TableLayout {
        Spacing = LayoutSpacing,
      };

      // From top to bottom: ignore and bad are inclusive lower limits, the three middle bands have
      // strict lower limits derived from good and bad, and good is an inclusive upper limit. The
      // ignore row has no swatch.
      distanceColorLayout.Rows.Add(new TableRow(ignore      , "", "≥", ignoreDistanceTextBox));
      distanceColorLayout.Rows.Add(new TableRow(bad         , new TableCell(colorBad, true),    "≥", badDistanceTextBox));
      distanceColorLayout.Rows.Add(new TableRow(high        , new TableCell(colorHigh, true),   ">", dummyHigh));
      distanceColorLayout.Rows.Add(new TableRow(medium      , new TableCell(colorMedium, true), ">", dummyMedium));
      distanceColorLayout.Rows.Add(new TableRow(low         , new TableCell(colorLow, true),    ">", dummyLow));
      distanceColorLayout.Rows.Add(new TableRow(good        , new TableCell(colorGood, true),   "≤", goodDistanceTextBox));
      #endregion

      #region Settings - Edits
      // Steps by 1; the value is copied in once rather than bound.
      ProximityAngleEdit = PointDeviationNumericUpDownWithUnitParsing();
      ProximityAngleEdit.Value = viewModel.ProximityAngle;

      HairScaleEdit = PointDeviationNumericUpDownWithUnitParsing();
      HairScaleEdit.Value = viewModel.HairScale;

      CurveDivisionsEdit = PointDeviationNumericUpDownWithUnitParsing();
      // Bound, so the binding writes the value back without PrivateUpdateViewModel copying it.
      CurveDivisionsEdit.ValueBinding.BindDataContext((PointDeviationViewModel m) => m.CurveDivisions);

      SurfaceMinPointCountEdit = PointDeviationNumericUpDownWithUnitParsing();
      SurfaceMinPointCountEdit.ValueBinding.BindDataContext((PointDeviationViewModel m) => m.SurfaceMinPointCount);

      var labelProximityAngle = new Label() { Text = Localization.LocalizeString("Proximity angle", 2952) };
      var labelHairScale = new Label() { Text = Localization.LocalizeString("Hair scale", 2953) };
      var labelCurveDivisions = new Label() { Text = Localization.LocalizeString("Curve divisions", 3291) };
      var labelSurfaceMinPointCount = new Label() { Text = Localization.LocalizeString("Surface min point count", 3292) }; ;
      #endregion

      var settingsLayout = new TableLayout { Spacing = LayoutSpacing };

      settingsLayout.Rows.Add(new TableRow(distanceColorLayout, null) );

      settingsLayout.Rows.Add(new TableRow(labelProximityAngle       , "", "", ProximityAngleEdit));
      settingsLayout.Rows.Add(new TableRow(labelHairScale            , "", "", HairScaleEdit));
      settingsLayout.Rows.Add(new TableRow(labelCurveDivisions       , "", "", CurveDivisionsEdit));
      settingsLayout.Rows.Add(new TableRow(labelSurfaceMinPointCount , "", "", SurfaceMinPointCountEdit));

      // The two check box rows come after the numeric settings.
      settingsLayout.Rows.Add(DisplayHair());
      settingsLayout.Rows.Add(CreateHairs());

      var settingsHeader = new ExpanderHeader { ContentPanel = { Content = settingsLayout }, Expanded = true, Collapsible = false };
      settingsHeader.SetHeaderContent(Localization.LocalizeString("Settings", 2954));
      #endregion

      #region Statistics
      // The results section is read-only; each value label is bound to a formatted string on the
      // view model.
      var resultsHeader = new ExpanderHeader { ContentPanel = { Content = Statistics() }, Expanded = true, Collapsible = false };
      resultsHeader.SetHeaderContent(Localization.LocalizeString("Results", 2957));
      #endregion

      var layout = new RhinoPanelStackLayout(Orientation.Vertical) { Items = { settingsHeader, resultsHeader, null } };
      // Disables the settings and results together whenever the view model's Enabled is false.
      layout.BindDataContext(c => c.Enabled, (PointDeviationViewModel m) => m.Enabled);

      // A view model with no evaluated points gets Enabled false, which disables the whole layout
      // through the binding above.
      var pc = viewModel?.PointCount ?? 0;
      if (viewModel != null)
      {
        viewModel.Enabled = pc > 0;
      }

      // Buttons
      var scrollable = new RhinoPanelScrollable { Content = layout };
      // The button row sits above the scrolling settings and results.
      var buttonRow = new RhinoButtonRow
      {
        Padding = new Padding(5, 0, 5, 5)
      };
      buttonRow.AddButton(ButtonStartAnalysis);
      buttonRow.AddButton(ButtonStopAnalysis);
      buttonRow.AddButton(ButtonCopyToClipboard);
      buttonRow.AddButton(ButtonHelp);

      var tableLayout = new RhinoPanelTableLayout();
      tableLayout.Rows.Add(buttonRow);
      // ScaleHeight false keeps the scrollable row from taking up the extra height.
      tableLayout.Rows.Add(new TableRow(scrollable) { ScaleHeight = false });

      Content = tableLayout;
    }

    /// <summary>
    /// Called when the host tab page is activated.
    /// </summary>
    public void PanelShown(uint documentSerialNumber, ShowPanelReason reason)
    {
      if (!(DataContext is PointDeviationViewModel vm))
      {
        return;
      }

      // Turning the display on and redrawing makes the analysis drawing reappear at once;
      // PanelHidden does the reverse.
      vm.Display.Enabled = true;
      vm.Document?.Views.Redraw();
    }

    /// <summary>
    /// Called when the panel is hidden.
    /// </summary>
    public void PanelHidden(uint documentSerialNumber, ShowPanelReason reason)
    {
      if (!(DataContext is PointDeviationViewModel vm))
      {
        return;
      }

      vm.Display.Enabled = false;
      vm.Document?.Views.Redraw();
    }

    public void PanelClosing(uint documentSerialNumber, bool onCloseDocument)
    {
      if (!(DataContext is PointDeviationViewModel vm))
      {
        return;
      }

      // Finish learns whether the document is closing and gets a tag naming the caller.
      // SetMode(true, true) then resets the view model and returns the buttons to idle.
      vm.Finish(onCloseDocument, "PanelClosing");
      SetMode(true, true);
    }

    private TableRow DrawbleSeparatorRow()
    {
      return NewDrawbleTableRow(new Label(), new Label(), new Label());
    }

    private TableRow NewDrawbleTableRow(Control drawable, string text, Control control)
    {
      return NewDrawbleTableRow(drawable, new Label { Text = text }, control);
    }

    private TableRow NewDrawbleTableRow(Control drawable, Control control1, Control control2)
    {
      // Four cells: the drawable, an empty cell, then the two controls.
      return new TableRow(drawable, null, control1, control2); ;
    }

    private ColorDrawable NewColorDrawable(string propertyName)
    {
      return new ColorDrawable(propertyName, 30, 20) { FullWidth = true };
    }

    private NumericUpDownWithUnitParsing PointDeviationNumericEditWithUnitParsing(string propertyName)
    {
      // Edit without a stepper; both finished typing and stepping push values through
      // UpdateViewModel.
      var textBox = new NumericUpDownWithUnitParsing(true)
      {
        ShowStepper = false,
        Width = RhinoLayout.FixedWidth(RhinoLayout.WidthControlType.Small),
        MaximumDecimalPlaces = 10
      };
      
      textBox.TextChangingDone += (sender, e) => UpdateViewModel();
      textBox.SteppingDone     += (sender, e) => UpdateViewModel();
      return textBox;
    }

    private NumericUpDownWithUnitParsing PointDeviationNumericUpDownWithUnitParsing()
    {
      // Step of 1. UpdateViewModel runs only when typing is finished or a step completes, not on
      // every keystroke.
      var numericView = new NumericUpDownWithUnitParsing(true) { Increment = 1.0 };
      numericView.Width = RhinoLayout.FixedWidth(RhinoLayout.WidthControlType.Small);
      numericView.MaximumDecimalPlaces = 10;
      
      numericView.TextChangingDone += (sender, args) => UpdateViewModel();
      numericView.SteppingDone     += (sender, args) => UpdateViewModel();
      return numericView;
    }

    private Label NewStatValueLabel(string propertyName)
    {
      var label = RhinoLayout.NewLabel("", false, true);
      label.TextAlignment = TextAlignment.Left;
      // Binds Text to the string property named by propertyName on the data context, so the view
      // model decides the number format.
      label.BindDataContext(Binding.Property<string>("Text"), Binding.Property<string>(propertyName));
      return label;
    }

    private static TableRow NewStatisticsRow(string labelText, Label label)
    {
      // Label in the first column. The value goes in a nested table with an unscaled cell and an
      // empty trailing cell, so it stays at its natural width on the left.
      return new TableRow(
        RhinoLayout.NewLabel(labelText),
        new TableLayout(
          new TableRow(
            new TableCell(label, false),
             null
          )
        )
      )
      { ScaleHeight = false };
    }

    private TableLayout Statistics()
    {
      return new TableLayout
      {
        Spacing = new Size(20, 4),
        Rows =
         {
           NewStatisticsRow(Localization.LocalizeString("Evaluated points", 2959),   NewStatValueLabel("PointCountString")),
           NewStatisticsRow(Localization.LocalizeString("Average distance", 2960),    NewStatValueLabel("MeanDistanceString")),
           NewStatisticsRow(Localization.LocalizeString("Median distance", 2961),     NewStatValueLabel("MedianDistanceString")),
           NewStatisticsRow(Localization.LocalizeString("Standard deviation", 2962),  NewStatValueLabel("StandardDeviationString")),
           NewStatisticsRow(Localization.LocalizeString("Maximum distance", 2963),    NewStatValueLabel("MaxDistanceString")),
           NewStatisticsRow(Localization.LocalizeString("Minimum distance", 2964),    NewStatValueLabel("MinDistanceString"))
         }
      };
    }

    private TableRow DisplayHair()
    {
      var labelDisplayHair = new Label { Text = Localization.LocalizeString("Show hairs", 2965) };
      var checkBoxShowHair = new CheckBox();
      checkBoxShowHair.CheckedBinding.BindDataContext((PointDeviationViewModel m) => m.ShowHair);
      // Pushes values right away. The Create hairs box below relies on its binding alone.
      checkBoxShowHair.CheckedChanged += (object sender, EventArgs args) => UpdateViewModel();

      return new TableRow(labelDisplayHair, "", "", checkBoxShowHair);
    }

    private TableRow CreateHairs()
    {
      var labelCreateHairs = new Label { Text = Localization.LocalizeString("Create hairs", 2966) };
      var checkBoxCreateLines = new CheckBox();
      checkBoxCreateLines.CheckedBinding.BindDataContext((PointDeviationViewModel m) => m.CreateLines);

      return new TableRow(labelCreateHairs, "", "", checkBoxCreateLines);
    }

    public void SetMode(bool start, bool shouldInvalidate)
    {
      // start true means idle: Enabled is cleared, results are reset, Start is enabled, and Stop
      // and Copy are disabled. start false means running and does the opposite.
      var vm = DataContext as PointDeviationViewModel;
      if (vm != null)
      {
        vm.Enabled = !start;
      }

      if (start)
      {
        // Reset runs only on the way back to idle, after Enabled has been cleared.
        vm?.Reset();
      }

      ButtonStartAnalysis.Enabled     = start;
      ButtonCopyToClipboard.Enabled   = !start;
      ButtonStopAnalysis.Enabled      = !start;

      // Repaints only when the caller asks and the panel is visible.
      if (shouldInvalidate && Visible)
      {
        Invalidate();
      }
    }

    private void PrivateUpdateViewModel()
    {
      var vm = DataContext as PointDeviationViewModel;
      if (vm != null)
      {
        // These two edits have no binding, so they are copied by hand before UpdateValues is
        // called.
        vm.HairScale      = HairScaleEdit.Value;
        vm.ProximityAngle = ProximityAngleEdit.Value;
      }

      vm?.UpdateValues();
    }

    private void SetEditColors()
    {
      var vm = DataContext as PointDeviationViewModel;
      // Eto's FromArgb takes red, green, blue, alpha, so this is opaque red.
      var red = Color.FromArgb(255, 0, 0, 255);
      // The normal enabled-text color from Rhino's appearance settings, converted to an Eto color.
      var textColor = AppearanceSettings.GetPaintColor(PaintColor.TextEnabled).ToEto();

      // IgnoreDistance must be greater than BadDistance
      if (vm.BadDistance >= vm.IgnoreDistance)
      {
        ignoreDistanceTextBox.TextColor = red;
      }
      else
      {
        ignoreDistanceTextBox.TextColor = textColor;
      }

      // BadDistance must be less than IgnoreDistance and greater than GoodDistance
      if (vm.IgnoreDistance <= vm.BadDistance || vm.GoodDistance >= vm.BadDistance)
      {
        badDistanceTextBox.TextColor = red;
      }
      else
      {
        badDistanceTextBox.TextColor = textColor;
      }

      // GoodDistance must be less then BadDistance
      if (vm.BadDistance <= vm.GoodDistance)
      {
        goodDistanceTextBox.TextColor = red;
      }
      else
      {
        goodDistanceTextBox.TextColor = textColor;
      }
    }

    private void ValidateEditValues()
    {
      var vm = DataContext as PointDeviationViewModel;
      // Only the first box whose text differs from the view model is written back, checked in the
      // order ignore, bad, good. Since each TextChanged comes from one box, usually only one
      // differs.
      if (ignoreDistanceTextBox.Text != vm.IgnoreDistanceText)
      {
        vm.IgnoreDistanceText = ignoreDistanceTextBox.Text;
      }
      else if (badDistanceTextBox.Text != vm.BadDistanceText)
      {
        vm.BadDistanceText = badDistanceTextBox.Text;
      }
      else if (goodDistanceTextBox.Text != vm.GoodDistanceText)
      {
        vm.GoodDistanceText = goodDistanceTextBox.Text;
      }

      // Colors are refreshed after the write, from the view model's numeric values.
      SetEditColors();
    }

    private void UpdateViewModel()
    {
      // Order matters: the threshold texts are written and colored first, then the numeric edits
      // are copied and UpdateValues is called.
      ValidateEditValues();
      PrivateUpdateViewModel();
    }

    private void OnCopy()
    {
      if (!(DataContext is PointDeviationViewModel vm))
      {
        return;
      }

      // Puts the view model's formatted results on the clipboard and echoes a note to the command
      // line.
      var cb = new Clipboard();
      cb.Text = vm.FormatResults();
      RhinoApp.WriteLine(Localization.LocalizeString("PointDeviation statistics copied to clipboard.", 2967));
    }

    private void OnApply()
    {
      // Pushes only the numeric edits, without the threshold-text step of UpdateViewModel.
      PrivateUpdateViewModel();
    }

    public void OnStartAnalysis()
    {
      if (!(DataContext is PointDeviationViewModel vm))
      {
        return;
      }

      // Band labels are refreshed from the boxes before the run.
      CalculateValues();

      // Switches to running mode before the command executes. Any result other than Success, such
      // as a cancel, puts the panel back to idle.
      SetMode(false, true);
      // The leading underscore runs the command by its English name.
      var result = Rhino.RhinoApp.ExecuteCommand(vm.Document, "_PointDeviation");
      if (result != Rhino.Commands.Result.Success)
      {
        SetMode(true, true);
      }
    }

    public void OnStopAnalysis()
    {
      if (!(DataContext is PointDeviationViewModel vm))
      {
        return;
      }

      // Ends the view model's run, cancels any active command with the "!" script without echoing
      // it, then returns to idle.
      vm.Finish(false, "OnStopAnalysis");
      Rhino.RhinoApp.RunScript("!", false);
      SetMode(true, true);
    }

    /// <summary>
    /// Return the url that this panels help file should show.
    /// </summary>
    public string HelpUrl { get; } = "commands/pointdeviation.htm";

    // Formats a number string: values below 0.001 in scientific notation,
    // others with up to 9 significant digits; non-numbers are returned unchanged.
    internal static string FormatDistanceText(string s)
    {
      double n;
      if (!double.TryParse(s, out n))
      {
        return s;
      }
      // !(n < 0.001) also lets NaN through to G9. Zero and negatives take the scientific branch,
      // e.g. 0 gives "0E+00" and -2 gives "-2E+00", while 1234.5678901234 gives "1234.56789".
      if (!(n < 0.001))
      {
        return n.ToString("G9");
      }
      return n.ToString("0.####E+00");
    }

    #region Calculation methods
    // Method, which fills the low, medium and high labels with the lower bounds
    // of three equal steps between the good and the bad distance
    public void CalculateValues()
    {
      // Lower edge of band i out of n equal bands from e to f. With e 0, f 3 and n 3, band 2
      // starts at 1 and band 3 at 2.
      double LowerBound(int i, double e, double f, int n)
      {
        return e + (i - 1) * (f - e) / n;
      }

      // Custom toString method, which formats a string to the following 3 types:
      // 1. The string itself, if it is not a valid number
      // 2. A string in scientific notation for numbers less than 0.001
      // 3. A string with up to 9 significant digits for all other numbers
      string formatString(string s)
      {
        double n;
        if (!double.TryParse(s, out n))
        {
          // If the string is not a valid number, return it as is
          return s;
        }
        else if (n < 0.001)
        {
          // For numbers less than 0.001, return the string in scientific notation with up to 4 decimals
          // and a 2-digit exponent
          return n.ToString("0.####E+00");
        }
        else
        {
          // For other numbers, limit the string to 9 significant digits
          return n.ToString("G9");
        }
      }

      // The low band starts at the good distance, so its label copies the good box text
      // unformatted, even when a value fails to parse.
      LowDistanceLabel.Text = goodDistanceTextBox.Text;

      // If either text fails to parse, for example "3e", which passes the keystroke filter, the
      // medium and high labels keep their previous text.
      if (!double.TryParse(goodDistanceTextBox.Text, out var goodDistanceValue) || !double.TryParse(badDistanceTextBox.Text, out var badDistanceValue))
      {
        return;
      }

      double medium = LowerBound(2, goodDistanceValue, badDistanceValue, 3);
      // The value is turned into text and then parsed again by formatString. With good 0.5 and bad
      // 2 the step is 0.5, so medium is 1 and high is 1.5.
      MediumDistanceLabel.Text = formatString(medium.ToString());

      double high = LowerBound(3, goodDistanceValue, badDistanceValue, 3);
      HighDistanceLabel.Text = formatString(high.ToString());

      // Alignment is set again on every recompute, including the low label, which was filled
      // before the early return.
      LowDistanceLabel.TextAlignment = TextAlignment.Left;
      MediumDistanceLabel.TextAlignment = TextAlignment.Left;
      HighDistanceLabel.TextAlignment = TextAlignment.Left;
    }
    #endregion
  }
}
