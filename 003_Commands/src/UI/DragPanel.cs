/*
 * Builds a dockable Rhino panel whose controls edit drag and soft-transform settings through
 * two-way bindings to the shared DragPanelViewModel singleton, plus a command that shows or hides
 * that panel. The panel constructor points its data context at the view model, creates each
 * control and binds it to one view model property, then arranges the controls in nested table
 * layouts. The sphere button runs an interactive sphere pick and writes the picked radius back to
 * the view model. DragSettingsCommand finds the panel through the Guid on DragPanel; interactive
 * runs just open it, while other run modes offer a Yes/No/Toggle option.
 */
using System;
using System.Collections.Generic;
using System.Runtime.InteropServices;
using Eto.Drawing;
using Eto.Forms;
using Rhino.Input;
using Rhino.Input.Custom;
using Rhino.Runtime;
using Rhino.UI.Controls;
using Rhino.UI.Controls.DataTemplates;
using Rhino.UI;
using Rhino.Commands;
using Rhino;
using Rhino.Resources;
using Rhino.Resources.Assets;
using Rhino.Resources.Assets.Rhino.Eto;
using Slider = Rhino.UI.Controls.Slider;
using Command = Rhino.Commands.Command;

namespace Commands.UI
{
  /// <summary>
  /// This Guid is the panel's identity: DragSettingsCommand.PanelId reads it through
  /// typeof(DragPanel).GUID, so changing it changes which panel the command opens and closes.
  /// </summary>
  [Guid("F517F64A-2F1F-447A-BA3B-768158579E9B")]
  public class DragPanel : Panel, IPanel
  {
    public DragPanel()
    {
      // Every BindDataContext below resolves against this shared instance, so the controls read
      // and write the same settings object that the arrow buttons change directly.
      DataContext = DragPanelViewModel.Instance;
      // SelectedIndex is stored in DragPlane, so list order is the stored value: 0 is World, 1
      // Construction Plane, 2 View, 3 UVN Plane, 4 Control Polygon. Reordering these entries
      // changes what a saved index means.
      var planeDropBox = new ComboBox {ReadOnly = true, 
        DataStore = new List<string>
        {
          Localization.LocalizeString("World", 3137),
          Localization.LocalizeString("Construction Plane", 3138),
          Localization.LocalizeString("View", 3139),
          Localization.LocalizeString("UVN Plane", 3140),
          Localization.LocalizeString("Control Polygon", 3141)
        }}.BindDataContext((ComboBox l) => l.SelectedIndex, (DragPanelViewModel vm) => vm.DragPlane);

      var dragStrengthEnabled = new CheckBox {Text = Localization.LocalizeString("Enabled", 3142) }
        .BindDataContext(c => c.Checked, (DragPanelViewModel vm) => vm.DragStrengthEnabled);

      // The numeric box and the slider below are both bound to DragStrength, so editing either one
      // moves the other through the view model.
      var dragStrength = new NumericUpDownWithUnitParsing(snapForSizingMode:true) { MinValue = 1, MaxValue = 100, DecimalPlaces = 0}
        .BindDataContext(d=>d.Value, (DragPanelViewModel vm) => vm.DragStrength);


      var dragStrengthDecrease = new Button { Text = "<" , Width = 32 };
      // The arrows change the view model rather than the controls, and the bound box and slider
      // then pick up the new value; for example 40 becomes 20 here or 80 with the other arrow.
      dragStrengthDecrease.Click += (s, e) => { DragPanelViewModel.Instance.DragStrength /= 2; };      
      var dragStrengthIncrease = new Button { Text = ">" , Width = 32 };
      dragStrengthIncrease.Click += (s, e) => { DragPanelViewModel.Instance.DragStrength *= 2; };

      var dragStrengthSlider = new Slider
      {
        MultipleValues = false, AllowValuesToCrossMaxRange = false, Decimals = 0
      };
      dragStrengthSlider.SetMinMax(0, 100);
      // Value1 is bound as a nullable int with zero decimals, so the slider moves in whole steps
      // over 0 to 100.
      dragStrengthSlider.BindDataContext((Slider c) => (int?) c.Value1, (DragPanelViewModel m) => m.DragStrength);

      var softTransformsEnabled = new CheckBox {Text = "Enabled" }
        .BindDataContext(c => c.Checked, (DragPanelViewModel vm) => vm.SoftTransformEnabled);
      var softTransformRadius = new Slider 
      {
        MultipleValues = false, AllowValuesToCrossRange = true, AllowValuesToCrossMaxRange = true, AllowValuesToCrossMinRange = false,
      };
      // The upper bound is twice the current application soft-transform radius but never less than
      // 1. For example, a radius of 3 gives 0.001 to 6, and a radius of 0.2 gives 0.001 to 1. The
      // range is computed once here, and AllowValuesToCrossMaxRange lets the value go past it, but
      // not below the minimum.
      softTransformRadius.SetMinMax(0.001, Math.Max(Rhino.ApplicationSettings.TransformSettings.SoftTransformRadius * 2.0, 1));
      softTransformRadius.BindDataContext((Slider d) => d.Value1, (DragPanelViewModel vm) => vm.SoftTransformRadius);

            var softTransformWeightU = new Slider
            {
                MultipleValues = false,
                AllowValuesToCrossRange = true,
                AllowValuesToCrossMaxRange = true,
                AllowValuesToCrossMinRange = false,
            };
            // Weights start on a 0 to 5 scale. They may be pushed above 5 because the maximum can
            // be crossed, but not below 0.
            softTransformWeightU.SetMinMax(0, 5);
            softTransformWeightU.BindDataContext((Slider d) => d.Value1, (DragPanelViewModel vm) => vm.SoftTransformWeightU);

            var softTransformWeightV = new Slider
            {
                MultipleValues = false,
                AllowValuesToCrossRange = true,
                AllowValuesToCrossMaxRange = true,
                AllowValuesToCrossMinRange = false,
            };
            softTransformWeightV.SetMinMax(0, 5);
            softTransformWeightV.BindDataContext((Slider d) => d.Value1, (DragPanelViewModel vm) => vm.SoftTransformWeightV);

            var sphereButton = new ImageButton
      {
        Image = Icons.TryGet(ResourceIds.Svg_SoftTransformRadiusSvg, new Size(16, 16)),
        ToolTip = Localization.LocalizeString("Set radius from sphere", 2707)
      };
      // The handler lets the user pick a sphere in the viewport and uses its radius as the
      // soft-transform radius.
      sphereButton.Click += SphereButtonOnClick;

      // Index 0 (Spherical) and 1 (Along object) are stored directly in
      // SoftTransformDistanceMeasure, so the list order matters.
      var shapeTypeDropbox = new ComboBox {ReadOnly = true, 
        DataStore = new List<string>
        {
          Localization.LocalizeString("Spherical", 3143),
          Localization.LocalizeString("Along object", 3144)
        }}.BindDataContext((ComboBox l) => l.SelectedIndex, (DragPanelViewModel vm) => vm.SoftTransformDistanceMeasure);

      var softTransformFalloffColor = new ColorPicker()
      .BindDataContext(l => l.Value, (DragPanelViewModel vm) => vm.SoftTransformFalloffColor);

      var splineSmooth = new ButtonSegmentedItem{ToolTip = Localization.LocalizeString("Smooth", 3145), Image = Icons.TryGet(ResourceIds.Svg_SoftTransformSmoothSvg, new Size(16,16))};
      var splineLinear = new ButtonSegmentedItem{ToolTip = Localization.LocalizeString("Linear", 3146), Image = Icons.TryGet(ResourceIds.Svg_SoftTransformLinearSvg, new Size(16,16))};
      var splineRound = new ButtonSegmentedItem{ToolTip = Localization.LocalizeString("Round", 3148), Image = Icons.TryGet(ResourceIds.Svg_SoftTransformRoundSvg, new Size(16,16))};
      var splineSharp = new ButtonSegmentedItem{ToolTip = Localization.LocalizeString("Sharp", 3149), Image = Icons.TryGet(ResourceIds.Svg_SoftTransformSharpSvg, new Size(16,16))};
      // With single selection, SelectedIndex maps to SoftTransformShape in the order the items are
      // added: 0 Smooth, 1 Linear, 2 Round, 3 Sharp.
      var segSwitch = new SegmentedButton {Style = "nofocusnoborder", SelectionMode = SegmentedSelectionMode.Single}; ;
      segSwitch.Items.Add(splineSmooth);
      segSwitch.Items.Add(splineLinear);
      segSwitch.Items.Add(splineRound);
      segSwitch.Items.Add(splineSharp);
      
      segSwitch.BindDataContext((SegmentedButton btn) => btn.SelectedIndex, (DragPanelViewModel vm) => vm.SoftTransformShape);

      // Layout
      
      Content = new TableLayout
      {
        Spacing = RhinoLayout.Spacing(4),
        Padding = RhinoLayout.Padding(3),
        Rows =
        {
          new TableCell(new TableLayout //drag
          {
            Spacing = RhinoLayout.Spacing(4),
            Padding = RhinoLayout.Padding(3),
            Rows =
            {
              new TableRow(
                new Label {Text = Localization.LocalizeString("Mode", 3150)},
                planeDropBox
              )
            }
          }),
          new TableRow(
            new PanelSeparator(Localization.LocalizeString("Drag Strength", 3151))
          ),
          new TableRow(
            dragStrengthEnabled
          ),
          new TableRow(
            dragStrength
          ),
          new TableRow(new TableLayout
          {
            Spacing = RhinoLayout.Spacing(4),
            Padding = RhinoLayout.Padding(3),
            Rows = {
              new TableRow(dragStrengthDecrease, dragStrengthIncrease, new TableCell(dragStrengthSlider, true))
            }
          }),
                    new TableRow(
            new PanelSeparator(Localization.LocalizeString("Soft Transform", 3152))
          ),
          new TableRow(softTransformsEnabled),
                    new TableRow(new TableLayout //radius
          {
            Spacing = RhinoLayout.Spacing(4),
            Padding = RhinoLayout.Padding(3),
            Rows = {
              new TableRow(new Label { Text = Localization.LocalizeString("Radius", 3153) }, new TableCell(softTransformRadius, true), sphereButton)
            }
          }),
                    new TableRow(new TableLayout //distance measure
          {
            Spacing = RhinoLayout.Spacing(4),
            Padding = RhinoLayout.Padding(3),
            Rows = {
              new TableRow(new Label { Text = Localization.LocalizeString("Distance Measure", 3154) }, shapeTypeDropbox)
            }
          }),
                    new TableRow(new TableLayout //weight
          {
            Spacing = RhinoLayout.Spacing(4),
            Padding = RhinoLayout.Padding(3),
            Rows =
            {
              new TableRow(
                new Label {Text = Localization.LocalizeString("Weight U", 3348)},
                new TableCell(softTransformWeightU, true)
              ),
              new TableRow(
                new Label {Text = Localization.LocalizeString("Weight V", 3349)},
                new TableCell(softTransformWeightV, true)
              ),
            }
          }),
                    new TableRow(new TableLayout //Shape
          {
            Spacing = RhinoLayout.Spacing(4),
            Padding = RhinoLayout.Padding(3),
            Rows = {
              new TableRow(new Label { Text = Localization.LocalizeString("Shape", 3155) }, segSwitch, null)
            }
          }),
          new TableRow(new TableLayout //falloff color
          {
            Spacing = RhinoLayout.Spacing(4),
            Padding = RhinoLayout.Padding(3),
            Rows = {
              new TableRow(new Label { Text = Localization.LocalizeString("Falloff Color", 3156) }, softTransformFalloffColor)
            }
          }),
          null
        }
      };
    }

    private void SphereButtonOnClick(object x, EventArgs y)
    {
      var getSphere = new GetSphere();
      // A cancelled or failed pick leaves the radius unchanged.
      if (getSphere.Get(out Rhino.Geometry.Sphere result) == Result.Success)
      {
        // The radius is written only when the data context is still a DragPanelViewModel;
        // otherwise the picked sphere is ignored.
        var vmodel = this.DataContext as DragPanelViewModel;
        if (vmodel is not null)
        {
          vmodel.SoftTransformRadius = result.Radius;
        }
      }
    }

    /// <summary>
    /// The IPanel callbacks do nothing, because the panel keeps no per-document state and every
    /// setting lives in the view model.
    /// </summary>
    public void PanelClosing(uint documentSerialNumber, bool onCloseDocument)
    {
    }

    public void PanelHidden(uint documentSerialNumber, ShowPanelReason reason)
    {
    }

    public void PanelShown(uint documentSerialNumber, ShowPanelReason reason)
    {
    }
  }

  public class DragSettingsCommand : Command
  {
    public DragSettingsCommand()
    {
      // Instance refers to the most recently constructed command object.
      Instance = this;
    }

    public static DragSettingsCommand Instance { get; private set; }

    public static Guid PanelId
    {
      get { return typeof(DragPanel).GUID; }
    }

    public override string EnglishName
    {
      get { return LOC.COMMANDNAME("DragSettings"); }
    }

    /// <summary>
    /// Offers a Visible option list whose default entry reflects the panel's current state. Yes
    /// opens the panel only if it is hidden, No closes it only if it is visible, and Toggle flips
    /// it. Any result other than an option pick returns Cancel and leaves the panel as it was.
    /// </summary>
    private Result RunCommandLine(bool bVisible)
    {
      var yesNoToggle = new List<LocalizeStringPair>(3)
      {
        Localization.LocalizeCommandOptionValue("Yes", 3159),
        Localization.LocalizeCommandOptionValue("No", 3160),
        Localization.LocalizeCommandOptionValue("Toggle", 3161)
      };
      // Index 0 is Yes and 1 is No, matching the order in yesNoToggle, so the prompt starts on the
      // current state.
      int index = bVisible ? 0 : 1;

      var go = new GetOption();
      go.SetCommandPrompt(Localization.LocalizeString("Drag settings panel", 3157));
      go.AddOptionList(Localization.LocalizeCommandOptionName("Visible", 3158), (IEnumerable<LocalizeStringPair>)yesNoToggle, index);
      GetResult rc = go.Get();
      if (rc == GetResult.Option)
      {
        CommandLineOption option = go.Option();
        // Without an option object there is no list index to act on, so the command reports
        // Failure.
        if (option == null) return Result.Failure;

        index = option.CurrentListOptionIndex;
        if (index == 0)
        {
          if (!bVisible)
            Panels.OpenPanel(PanelId);
        }
        else if (1 == index)
        {
          if (bVisible)
            Panels.ClosePanel(PanelId);
        }
        else
        {
          if (bVisible)
            Panels.ClosePanel(PanelId);
          else
            Panels.OpenPanel(PanelId);
        }
      }
      else
        return Result.Cancel;

      return Result.Success;
    }

    protected override Result RunCommand(RhinoDoc doc, RunMode mode)
    {
      bool bVisible = Panels.IsPanelVisible(PanelId, true);
      // Run modes other than Interactive get the option prompt, so the panel can also be hidden or
      // toggled from a command line.
      if (RunMode.Interactive != mode)
        return RunCommandLine(bVisible);

      // The interactive path always opens the panel and never closes it.
      Panels.OpenPanel(PanelId);
      return Result.Success;
    }
  }
}
