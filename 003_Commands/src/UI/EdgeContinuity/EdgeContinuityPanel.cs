/*
 * Builds the Edge Continuity tool panel for Rhino, an Eto form whose controls all bind to one
 * static EdgeContinuityViewmodel that holds the analysis settings and the edge pairs. CreateUI
 * runs from the constructor, sets that view model as the data context and lays out a top bar and
 * three expander sections for evaluation, display and tolerances. Panel lifecycle overrides point
 * the view model at the shown document and resync conduit visibility. When the panel closes for a
 * live document, they remove every edge pair and lift the native display suppression.
 */
using System;
using Eto.Forms;
using Rhino;
using Rhino.Commands;
using Eto.Drawing;
using Eto;
using Rhino.UI;
using Rhino.UI.Internal.TabPanels.Controls;
using Rhino.Geometry;
using Rhino.Runtime;
using Rhino.UI.Controls;
using System.Runtime.InteropServices;
using Rhino.Display;
using Rhino.DocObjects;

#pragma warning disable CS4014

namespace Commands.UI.EdgeContinuity
{
  /// <summary>
  /// The fixed Guid gives the panel its identity when Rhino registers it, and PanelStyles.Tool
  /// marks it as a tool-style panel.
  /// </summary>
  [Guid("F7CDA9C5-A66C-4AE6-87B5-89C24254E3B3")]
  [RhinoPanelStyle(PanelStyles.Tool)]
  public class EdgeContinuityPanel : AnalysisDisplayPanel, IHelp
  {
    /// <summary>
    /// Passes the shown document to the shared view model before the base class handles the event,
    /// so the view model already targets the right document.
    /// </summary>
    public override void PanelShown(uint documentSerialNumber, ShowPanelReason reason)
    {
      // A serial number of 0 is skipped, which leaves the view model on whatever document it had
      // before.
      if (documentSerialNumber > 0)
      {
        vm.DocumentSerialNumber = documentSerialNumber;
        vm.SyncConduitVisibleFromState();
      }
      base.PanelShown(documentSerialNumber, reason);
    }

    /// <summary>
    /// Called by the base panel when its display toggle needs refreshing, and it re-reads conduit
    /// visibility from the view model's state.
    /// </summary>
    protected override void SyncDisplayToggle()
    {
      vm?.SyncConduitVisibleFromState();
    }

    public override void PanelHidden(uint documentSerialNumber, ShowPanelReason reason)
    {
      base.PanelHidden(documentSerialNumber, reason);
    }

    /// <summary>
    /// Base cleanup runs first. If the serial number no longer resolves to a document, the method
    /// returns and leaves the pairs and the suppression flag untouched.
    /// </summary>
    public override void PanelClosing(uint documentSerialNumber, bool onCloseDocument)
    {
      base.PanelClosing(documentSerialNumber, onCloseDocument);

      var doc = RhinoDoc.FromRuntimeSerialNumber(documentSerialNumber);
      if (doc == null) return;

      // Cleanup: remove all edge pairs and re-enable this doc's normal display
      vm.RemoveAllEdgeContinuityPairs();
      // Clears the native flag that suppresses this document's normal edge-continuity display,
      // keyed by the same serial number.
      UnsafeNativeMethods.CRhinoVisualAnalysisMode_SetEdgeContinuityDisplaySuppressed(documentSerialNumber, false);

      // Redraws the views so the removed pairs and the restored display show up at once.
      doc.Views.Redraw();
    }

    /// <summary>
    /// Wraps a colour swatch in a panel with 2-pixel padding on macOS and none elsewhere.
    /// </summary>
    Panel colorPanel(ColorDrawable colorDrawable)
    {
      return new Panel()
      {
        Content = colorDrawable,
        Padding = HostUtils.RunningOnOSX ? new Padding(2, 2) : new Padding(0, 0)
      };
    }

    /// <summary>
    /// The base receives the edge-continuity visual analysis mode id, which ties this panel to that
    /// analysis mode.
    /// </summary>
    public EdgeContinuityPanel()
      : base(VisualAnalysisMode.RhinoEdgeContinuityAlalysisModeId)
    {
      CreateUI();

    }

    /// <summary>
    /// Static, so every instance of the panel shares one view model, created before the first
    /// constructor runs. The document serial number it holds is whatever the last PanelShown set.
    /// </summary>
    static EdgeContinuityViewmodel vm = new EdgeContinuityViewmodel();
    void CreateUI()
    {
      // With the view model as DataContext, every BindDataContext call below resolves its property
      // path against it.
      DataContext = vm;
      // Supplies the three localized scale captions to the view model, which exposes the current
      // one through ScaleName.
      vm.SetScaleNames(Localization.LocalizeString("Distance scale", 3263),
                       Localization.LocalizeString("Tangency scale", 3264),
                       Localization.LocalizeString("Curvature scale", 3265));

      TableLayout layout = new TableLayout();
      layout.Spacing = RhinoLayout.Spacing(RhinoLayout.SpacingType.Small);

      // Top row: add/remove pair buttons, and help button.
      var helpButton = new ImageButton(Rhino.Resources.ResourceIds.Svg_namedItemHelpSvg, Localization.LocalizeString("Help", 3266));

      helpButton.Click += (_, _) =>
      {
        CallForHelp();
      };
      var addPairButton = new ImageButton(Rhino.Resources.ResourceIds.PlusCircleSvg, Localization.LocalizeString("Add edge pair", 3267));
      // Pair display is switched on only when OnAddRemoveObjects reports success. Because the
      // toggle switch is bound to ConduitVisible, it turns on as well.
      addPairButton.Click += (_, _) =>
      {
        if (OnAddRemoveObjects(true))
          vm.ConduitVisible = true;
      };
      var removePairButton = new ImageButton(Rhino.Resources.ResourceIds.RemoveObjectsSvg, Localization.LocalizeString("Remove edge pair", 3268));
      // Removing pairs uses the same routine with false and leaves conduit visibility as it is.
      removePairButton.Click += (_, _) => OnAddRemoveObjects(false);
      var removeAllPairButton = new ImageButton(Rhino.Resources.ResourceIds.Svg_namedItemDeleteHotSvg, Localization.LocalizeString("Remove all edge pairs", 3269));
      removeAllPairButton.Click += OnRemoveAllEdgePairs;
      var topRowLayout = new TopRowButtonLayout
      {
        ItemPadding = 0,
        Items =
        {
          addPairButton,
          removePairButton,
          removeAllPairButton,
          helpButton
        }
      };



      var toggleSwitch = new ToggleSwitch()
      {
        ToolTip = Localization.LocalizeString("Toggle Edge Continuity Display", 4246)
      };
      // Binds the switch's IsOn to ConduitVisible, so the switch and the add-pair button control
      // the same flag.
      toggleSwitch.BindDataContext(c => c.IsOn, (EdgeContinuityViewmodel m) => m.ConduitVisible);

      // The button row takes the stretching slot, and the toggle sits in a small table whose empty
      // rows above and below centre it vertically beneath a 5-pixel top pad.
      var topLayout = new StackLayout()
      {
        Orientation = Orientation.Horizontal,
        VerticalContentAlignment = VerticalAlignment.Top,
        Spacing = 4,
        Padding = new Padding(5, 5, 10, 5),
        Items =
        {
          {topRowLayout, true },
          {new TableLayout()
          {
            Padding = new Padding(0,5,0,0),
            Rows =
            {
              null,
              new TableRow(new TableCell(toggleSwitch)),
              null
            }
          }
        }
        }
      };
      var showLabelsCheckBox = new CheckBox();
      showLabelsCheckBox.Text = Localization.LocalizeString("Show Labels", 3270);
      // One check box is bound two-way to ShowDistance, ShowTangency and ShowCurvature, so a
      // single click covers the labels of all three continuity levels.
      showLabelsCheckBox.CheckedBinding.BindDataContext<EdgeContinuityViewmodel>(m => m.ShowDistance, DualBindingMode.TwoWay);
      showLabelsCheckBox.CheckedBinding.BindDataContext<EdgeContinuityViewmodel>(m => m.ShowTangency, DualBindingMode.TwoWay);
      showLabelsCheckBox.CheckedBinding.BindDataContext<EdgeContinuityViewmodel>(m => m.ShowCurvature, DualBindingMode.TwoWay);

      // Segment order sets the index: G0 is 0, G1 is 1 and G2 is 2, and that index is bound to
      // Continuity.
      var segmentedButton = new SegmentedButton();
      segmentedButton.Items.Add(new ButtonSegmentedItem { Text = "G0", Width = 65 });
      segmentedButton.Items.Add(new ButtonSegmentedItem { Text = "G1", Width = 65 });
      segmentedButton.Items.Add(new ButtonSegmentedItem { Text = "G2", Width = 65 });
      segmentedButton.BindDataContext(c => c.SelectedIndex, (EdgeContinuityViewmodel m) => m.Continuity);
      // Sets the index directly from the view model so the first selection matches Continuity
      // before any change notification arrives.
      segmentedButton.SelectedIndex = vm.Continuity;
      segmentedButton.SelectionMode = SegmentedSelectionMode.Single;
      // Evaluation options
      var evaluateHeader = new ExpanderHeader
      {
        ContentIndent = 0,
        ContentPanel =
        {
          Content = new TableLayout
          {
            Padding = RhinoLayout.Padding(RhinoLayout.PaddingType.Large),
            Spacing = RhinoLayout.Spacing(),
            Rows =
            {
              new TableRow
              {
                Cells =
                {
                  null,
                  new TableCell(segmentedButton),
                  null,
                },
              },
            },
          },
        },
        UseLargeText = false,
        Expanded = true,
        Collapsible = false
      };
      evaluateHeader.SetHeaderContent(Localization.LocalizeString("Evaluate", 3272));

      // Settings
      var labelScale = new SecondaryLabel(vm.ScaleName);
      // The caption text follows ScaleName, so it changes whenever the view model reports a new
      // scale name.
      labelScale.Bind(c => c.Text, vm, m => m.ScaleName);

      // The scale may not go below 0, keeps one decimal place and steps by 1.0.
      var numericUpScale = new NumericUpDownWithUnitParsing(useKeyDown: true)
      {
        Width = 100,
        MinValue = 0.0,
        MaximumDecimalPlaces = 1,
        Increment = 1.0
      };
      numericUpScale.Bind(c => c.Value, vm, m => m.Scale, DualBindingMode.TwoWay);

      var labelDensity = new SecondaryLabel(Localization.LocalizeString("Sample Count", 3273));
      // The sample count has a minimum of 2 and no decimal places, so only whole counts of two or
      // more are accepted.
      var numericUpDensity = new NumericUpDownWithUnitParsing(useKeyDown: true)
      {
        Width = 100,
        MinValue = 2.0,
        MaximumDecimalPlaces = 0,
      };
      numericUpDensity.Bind(c => c.Value, vm, m => m.Density, DualBindingMode.TwoWay);

      // Swatch height offset is 15 on macOS and 20 elsewhere, which pairs with colorPanel's
      // platform-specific padding.
      int drawableOffset = HostUtils.RunningOnOSX == true ? 15 : 20;
      var drawableGood = new ColorDrawable("GoodColor", 10, drawableOffset) { FullWidth = true };
      // Each swatch fill follows its view model colour: GoodColor for pass, BadColor for fail and
      // MaxColor for the maximum.
      drawableGood.BindDataContext(c => c.FillColor, (EdgeContinuityViewmodel m) => m.GoodColor);
      var drawableBad = new ColorDrawable("BadColor", 10, drawableOffset) { FullWidth = true };
      drawableBad.BindDataContext(c => c.FillColor, (EdgeContinuityViewmodel m) => m.BadColor);
      var drawableMax = new ColorDrawable("MaxColor", 10, drawableOffset) { FullWidth = true };
      drawableMax.BindDataContext(c => c.FillColor, (EdgeContinuityViewmodel m) => m.MaxColor);
      // Display Settings
      var displayHeader = new ExpanderHeader
      {
        ContentIndent = 0,
        ContentPanel =
        {
          Content = new TableLayout
          {
            Padding = new Padding(11,0,0,5),
            Spacing = RhinoLayout.Spacing(),
            Rows =
            {
              new TableRow(labelScale , new TableCell(numericUpScale, true)),
              new TableRow(labelDensity, numericUpDensity),
              new TableRow(new SecondaryLabel(Localization.LocalizeString("Pass", 3274) ), colorPanel(drawableGood)),
              new TableRow(new SecondaryLabel(Localization.LocalizeString("Fail", 3275) ), colorPanel(drawableBad)),
              new TableRow(new SecondaryLabel(Localization.LocalizeString("Max", 3276) ), colorPanel(drawableMax)),
              new TableRow(showLabelsCheckBox, null),
            }
          }
        },
        UseLargeText = false,
        Expanded = true,
        Collapsible = true,
      };

      displayHeader.SetHeaderContent(Localization.LocalizeString("Display Settings", 3277));


      // Tolerances
      var numericUpCurvTol = new NumericUpDownWithUnitParsing(useKeyDown: true)
      {
        Width = 100,
        ShowStepper = false,
        MinValue = 0.0,
        MaximumDecimalPlaces = 3
      };
      numericUpCurvTol.Bind(c => c.Value, vm, m => m.CurvatureTolerance, DualBindingMode.TwoWay);

      var numericUpTanTol = new NumericUpDownWithUnitParsing(useKeyDown: true)
      {
        Width = 100,
        ShowStepper = false,
        MinValue = 0.0,
        MaximumDecimalPlaces = 3
      };
      numericUpTanTol.Bind(c => c.Value, vm, m => m.TangentTolerance, DualBindingMode.TwoWay);
      var numericUpDistTol = new NumericUpDownWithUnitParsing(useKeyDown: true)
      {
        Width = 100,
        ShowStepper = false,
        MinValue = 0.0,
        MaximumDecimalPlaces = 3
      };
      numericUpDistTol.Bind(c => c.Value, vm, m => m.DistanceTolerance, DualBindingMode.TwoWay);
      // Each label sits in a nested row with an empty cell before its continuity tag, so the G0,
      // G1 and G2 markers line up on the right.
      var labelDist = new SecondaryLabel(Localization.LocalizeString("Distance", 3278)) { ToolTip = Localization.LocalizeString("Distance tolerance in units", 3279) };
      var labelTan = new SecondaryLabel(Localization.LocalizeString("Tangency", 3280)) { ToolTip = Localization.LocalizeString("Tangency tolerance in degrees", 3281) };
      var labelCurv = new SecondaryLabel(Localization.LocalizeString("Curvature", 3282)) { ToolTip = Localization.LocalizeString("Relative curvature tolerance", 2040) };
      var toleranceHeader = new ExpanderHeader
      {
        ContentIndent = 0,
        ContentPanel =
        {
          Content = new TableLayout
          {
            Padding = new Padding(11, 0, 0, 0),
            Spacing = RhinoLayout.Spacing(),
            Rows =
            {
              new TableRow(
                  new TableCell(new TableLayout
                  {
                    Spacing = RhinoLayout.Spacing(),
                    Rows =
                    {
                      new TableRow(labelDist,null,"(G0)")
                    }
                  }, true),
                  new TableCell(numericUpDistTol,true)),
              new TableRow(
                  new TableCell(new TableLayout
                  {
                    Spacing = RhinoLayout.Spacing(),
                    Rows =
                    {
                      new TableRow(labelTan,null,"(G1)")
                    }
                  }),
                  new TableCell(numericUpTanTol,true)),
              new TableRow(
                  new TableCell(new TableLayout
                  {
                    Spacing = RhinoLayout.Spacing(),
                    Rows =
                    {
                      new TableRow(labelCurv,null,"(G2)")
                    }
                  }),
                  new TableCell(numericUpCurvTol,true))
            }
          }
        },
        UseLargeText = false,
        Expanded = true,
        Collapsible = true,
      };

      toleranceHeader.SetHeaderContent(Localization.LocalizeString("Tolerances", 3284));

      // Evaluate is fixed open (Collapsible is false), while Display Settings and Tolerances can
      // be collapsed.
      var settingsContent = new TableLayout
      {
        Padding = new Padding(10, 0, 10, 10),
        Rows =
        {
          evaluateHeader,
          displayHeader,
          toleranceHeader,
        },
      };

      layout.Rows.Add(settingsContent);
      // The null row takes up leftover height so the sections stay at the top.
      layout.Rows.Add((TableRow)null); // spacer
      // The base helper combines the top bar and the settings body into the panel's content.
      Content = CreateToolbarContent(topLayout, layout);
    }

    private void OnRemoveAllEdgePairs(object sender, EventArgs e)
    {
      vm.RemoveAllEdgeContinuityPairs();
    }

    /// <summary>
    /// Up multiplies the value by ten and down divides it by ten: 5 becomes 50 or 0.5.
    /// </summary>
    private void ScaleStep(object sender, StepperEventArgs e)
    {
      var numericUpDown = sender as NumericUpDownWithUnitParsing;
      double next = e.Direction == StepperDirection.Up ? numericUpDown.Value * 10.0 : numericUpDown.Value / 10.0;
      numericUpDown.Value = next;
    }
    /// <summary>
    /// A relative help topic path, opened through RhinoHelp.Show when the help button is clicked.
    /// </summary>
    public string HelpUrl => "commands/edgecontinuity.htm";
    void CallForHelp()
    {
      RhinoHelp.Show(HelpUrl);
    }
  }
}
