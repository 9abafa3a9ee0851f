/*
 * Builds a dockable soft-transform panel whose controls are all bound to the single shared
 * SoftTransformPanelViewModel.Instance. A fixed top row holds the restore-defaults and help
 * buttons and an on/off toggle. Below it, a scrollable area holds the shape, falloff color,
 * distance type, radius with a sphere picker, surface U/V counts and boundary constraints. The
 * radius controls and the surface-count controls are enabled or disabled from the view model's
 * UsesRadius and UsesSurfaceCounts flags. A static set of shown panels switches the shared Enabled
 * flag on when the first panel appears and off when the last one closes.
 */
using System;
using System.Collections.Generic;
using System.Runtime.InteropServices;
using Eto.Drawing;
using Eto.Forms;
using Rhino;
using Rhino.DocObjects.Tables;
using Rhino.Geometry;
using Rhino.Input.Custom;
using Rhino.Resources;
using Rhino.Runtime;
using Rhino.UI;
using Rhino.UI.Controls;

namespace Commands.UI
{
  [Guid("F517F64A-2F1F-447A-BA3B-768158579E9B")]
  public class SoftTransformPanel : Panel, IPanel, IHelp
  {
    public SoftTransformPanel()
    {
      // Every panel instance binds to the same view model, so a change made in one open panel
      // shows in all of them.
      DataContext = SoftTransformPanelViewModel.Instance;

      var tsToggle = new ToggleSwitch
      {
        ToolTip = Localization.LocalizeString("Toggle Soft Transform", 1322),
      };
      // Enabled is also set by PanelShown and PanelClosing, so the toggle reflects those changes
      // as well as user clicks.
      tsToggle.BindDataContext(c => c.IsOn, (SoftTransformPanelViewModel vm) => vm.Enabled);

      var restoreDefaults = new ImageButton(ResourceIds.Svg_namedItemRestoreHotSvg,
        Localization.LocalizeString("Restore Defaults", 1325));
      restoreDefaults.Click += (_, _) =>
      {
        // This resets the application soft-transform settings directly rather than writing the
        // view model's properties.
        Rhino.ApplicationSettings.SoftTransformSettings.RestoreDefaults();
      };
      var help = new ImageButton(ResourceIds.Svg_namedItemHelpSvg,
        Localization.LocalizeString("Help", 1326));
      help.Click += (_, _) =>
      {
        RhinoHelp.Show(HelpUrl);
      };

      var topButtonsLayout = new TopRowButtonLayout
      {
        ItemPadding = 0,
        Items =
        {
          restoreDefaults,
          help
        }
      };

      var toggleLayout = new TableLayout
      {
        Padding = new Padding(0, 5, 0, 0),
        Rows =
        {
          null,
          new TableRow(new TableCell(tsToggle, false)),
          null,
        }
      };

      var topLayout = new StackLayout
      {
        Orientation = Orientation.Horizontal,
        Padding = new Padding(5, 5, 10, 5),
        Spacing = 4,
        VerticalContentAlignment = VerticalAlignment.Stretch,
        Items =
        {
          new StackLayoutItem(topButtonsLayout, true),
          new StackLayoutItem(toggleLayout, false),
        }
      };

      var slRadius = new Rhino.UI.Controls.Slider(null, false)
      {
        MultipleValues = false,
        AllowValuesToCrossRange = true,
        AllowValuesToCrossMaxRange = true, AllowValuesToCrossMinRange = false,
      };
      // The range is 0.001 up to twice the current radius, with 1 as the smallest upper limit. For
      // example, a radius of 3 gives a maximum of 6, and a radius of 0.2 gives 1. The range is
      // fixed when the panel is built.
      slRadius.SetMinMax(0.001, Math.Max(Rhino.ApplicationSettings.SoftTransformSettings.Radius * 2.0, 1.0));
      slRadius.BindDataContext(d => d.Value1, (SoftTransformPanelViewModel vm) => vm.Radius);
      slRadius.BindDataContext(d => d.Enabled, (SoftTransformPanelViewModel vm) => vm.UsesRadius);

      var slCvCountU = new Rhino.UI.Controls.Slider(null, false)
      {
        MultipleValues = false,
        AllowValuesToCrossRange = true,
        AllowValuesToCrossMaxRange = true, AllowValuesToCrossMinRange = false,
        Decimals = 0
      };
      // Counts run from 0 to 5, and Decimals = 0 keeps them whole numbers.
      slCvCountU.SetMinMax(0, 5);
      slCvCountU.BindDataContext(d => d.Value1, (SoftTransformPanelViewModel vm) => vm.CvCountU);
      slCvCountU.BindDataContext(d => d.Enabled, (SoftTransformPanelViewModel vm) => vm.UsesSurfaceCounts);

      var slCvCountV = new Rhino.UI.Controls.Slider(null, false)
      {
        MultipleValues = false,
        AllowValuesToCrossRange = true,
        AllowValuesToCrossMaxRange = true, AllowValuesToCrossMinRange = false,
        Decimals = 0
      };
      slCvCountV.SetMinMax(0, 5);
      slCvCountV.BindDataContext(d => d.Value1, (SoftTransformPanelViewModel vm) => vm.CvCountV);
      slCvCountV.BindDataContext(d => d.Enabled, (SoftTransformPanelViewModel vm) => vm.UsesSurfaceCounts);

      // The top padding is 5 on macOS and 6 elsewhere. SliderWithOffset uses it to push labels and
      // the sphere button down to line up with the slider bar.
      var sliderBarOffset = HostUtils.RunningOnOSX ? 5 : 6;

      Control SliderWithOffset(Control control)
      {
        // Null rows above and below center the wrapped control vertically, with the offset applied
        // as top padding.
        return new TableLayout
        {
          Padding = new Padding(0, sliderBarOffset, 0, 0),
          Rows =
          {
            null,
            new TableRow(new TableCell(control)),
            null,
          }
        };
      }

      var btnSphere = new ImageButton
      {
        Image = Rhino.Resources.Assets.Rhino.Eto.Icons.TryGet(ResourceIds.Svg_SoftTransformRadiusSvg, new Size(16, 16)),
        ToolTip = Localization.LocalizeString("Set radius from sphere", 2707)
      };
      btnSphere.BindDataContext(b => b.Enabled, (SoftTransformPanelViewModel vm) => vm.UsesRadius);
      // GetSphere asks the user to pick a sphere. Only a Success result copies its radius into the
      // view model, so cancelling leaves the radius unchanged.
      btnSphere.Click += (x, y) =>
      {
        Sphere sphere;
        var gs = new GetSphere();
        var result = gs.Get(out sphere);
        if (result == Rhino.Commands.Result.Success)
        {
          if (DataContext is SoftTransformPanelViewModel vm)
          {
            vm.Radius = sphere.Radius;
          }
        }
      };

      Label RowLabel(string text) => new Label
      {
        Text = text,
        VerticalAlignment = VerticalAlignment.Top,
      };

      // DistanceMode is bound to the selected index, so the list order sets the value: 0 is
      // Spherical and 1 is Along object.
      var rbDistanceMode = new RadioButtonList
      {
        Orientation = Orientation.Vertical,
        DataStore = new List<string>
        {
          Localization.LocalizeString("Spherical", 3143),
          Localization.LocalizeString("Along object", 3144),
        },
      };
      rbDistanceMode.BindDataContext(l => l.SelectedIndex, (SoftTransformPanelViewModel vm) => vm.DistanceMode);

      var colorPickerFalloff = new ColorPicker
      {
      };
      colorPickerFalloff.BindDataContext(l => l.Value, (SoftTransformPanelViewModel vm) => vm.FalloffColor);

      var smoothItem = new ButtonSegmentedItem
      {
        ToolTip = Localization.LocalizeString("Smooth", 3145),
        Image = Rhino.Resources.Assets.Rhino.Eto.Icons.TryGet(ResourceIds.Svg_SoftTransformSmoothSvg, new Size(16, 16)),
      };
      var linearItem = new ButtonSegmentedItem
      {
        ToolTip = Localization.LocalizeString("Linear", 3146),
        Image = Rhino.Resources.Assets.Rhino.Eto.Icons.TryGet(ResourceIds.Svg_SoftTransformLinearSvg, new Size(16, 16)),
      };
      var roundItem = new ButtonSegmentedItem
      {
        ToolTip = Localization.LocalizeString("Round", 3148),
        Image = Rhino.Resources.Assets.Rhino.Eto.Icons.TryGet(ResourceIds.Svg_SoftTransformRoundSvg, new Size(16, 16)),
      };
      var sharpItem = new ButtonSegmentedItem
      {
        ToolTip = Localization.LocalizeString("Sharp", 3149),
        Image = Rhino.Resources.Assets.Rhino.Eto.Icons.TryGet(ResourceIds.Svg_SoftTransformSharpSvg, new Size(16, 16)),
      };

      // Shape is bound to SelectedIndex, so smooth, linear, round and sharp map to 0 through 3.
      // Reordering the items changes which shape each value selects.
      var segBtnShape = new SegmentedButton
      {
        Style = "nofocusnoborder",
        SelectionMode = SegmentedSelectionMode.Single,
        Items =
        {
          smoothItem,
          linearItem,
          roundItem,
          sharpItem,
        },
      };
      segBtnShape.BindDataContext(btn => btn.SelectedIndex, (SoftTransformPanelViewModel vm) => vm.Shape);

      var cbConstraints = new CheckBox
      {
        Text = Localization.LocalizeString("Boundary constraints", 2048),
      };
      cbConstraints.BindDataContext(c => c.Checked, (SoftTransformPanelViewModel vm) => vm.ShowConstraintWidgets);

      // The same hint text is set as the tooltip on both the slider and its row label.
      var cvHint = Rhino.UI.LOC.STR("Surfaces only: how many control points the falloff reaches in U");
      var cvHintV = Rhino.UI.LOC.STR("Surfaces only: how many control points the falloff reaches in V");
      slCvCountU.ToolTip = cvHint;
      slCvCountV.ToolTip = cvHintV;

      var lblRadius = RowLabel(Localization.LocalizeString("Radius", 3153));
      lblRadius.BindDataContext(c => c.Enabled, (SoftTransformPanelViewModel vm) => vm.UsesRadius);
      var lblCvU = RowLabel(Rhino.UI.LOC.STR("Surface U"));
      lblCvU.ToolTip = cvHint;
      lblCvU.BindDataContext(c => c.Enabled, (SoftTransformPanelViewModel vm) => vm.UsesSurfaceCounts);
      var lblCvV = RowLabel(Rhino.UI.LOC.STR("Surface V"));
      lblCvV.ToolTip = cvHintV;
      lblCvV.BindDataContext(c => c.Enabled, (SoftTransformPanelViewModel vm) => vm.UsesSurfaceCounts);

      var radiusLayout = new TableLayout
      {
        Spacing = RhinoLayout.Spacing(RhinoLayout.SpacingType.Controls),
        Rows =
        {
          new TableRow(
            new TableCell(slRadius, true),
            new TableCell(SliderWithOffset(btnSphere), false)),
        },
      };

      var innerLayout = new TableLayout
      {
        Spacing = RhinoLayout.Spacing(RhinoLayout.SpacingType.Cards),
        Rows =
        {
          new TableRow(
            new TableCell(RowLabel(Localization.LocalizeString("Shape", 3155)), false),
            new TableCell(new TableLayout(new TableRow(segBtnShape, null)), true)),
          new TableRow(
            new TableCell(RowLabel(Rhino.UI.LOC.STR("Falloff color")), false),
            new TableCell(colorPickerFalloff, true)),
          new TableRow(
            new TableCell(new TableLayout
            {
              Rows = { new TableRow(new TableCell(new Label { Text = Rhino.UI.LOC.STR("Type") })) }
            }, false),
            new TableCell(rbDistanceMode, true)),
          new TableRow(
            new TableCell(SliderWithOffset(lblRadius), false),
            new TableCell(radiusLayout, true)),
          new TableRow(
            new TableCell(SliderWithOffset(lblCvU), false),
            new TableCell(slCvCountU, true)),
          new TableRow(
            new TableCell(SliderWithOffset(lblCvV), false),
            new TableCell(slCvCountV, true)),
        },
      };

      var contentLayout = new TableLayout
      {
        Spacing = RhinoLayout.Spacing(RhinoLayout.SpacingType.Cards),
        Padding = new Padding(10, 0, 10, 10),
        Rows =
        {
          new TableRow(new TableCell(innerLayout)),
          new TableRow(new TableCell(cbConstraints)),
          null,
        },
      };

      // The top row keeps its natural height, and ScaleHeight gives all remaining height to the
      // scrollable settings area.
      Content = new TableLayout
      {
        Spacing = RhinoLayout.Spacing(RhinoLayout.SpacingType.Cards),
        Rows =
        {
          topLayout,
          new TableRow(new TableCell(new Scrollable { Border = BorderType.None, Content = contentLayout })) { ScaleHeight = true },
        }
      };
    }

    public string HelpUrl => "commands/SoftTransform.htm";

    /// <summary>
    /// This static set holds the panel instances currently shown, and all panels share it.
    /// </summary>
    private static readonly HashSet<SoftTransformPanel> s_openPanels = new HashSet<SoftTransformPanel>();

    public void PanelClosing(uint documentSerialNumber, bool onCloseDocument)
    {
      // Enabled is cleared only when the last shown panel closes. For example, with panels A and B
      // shown, closing A leaves one panel, so Enabled stays on.
      s_openPanels.Remove(this);
      if (s_openPanels.Count == 0)
      {
        SoftTransformPanelViewModel.Instance.Enabled = false;
      }
    }

    /// <summary>
    /// Hiding a panel does not remove it from the set, so a hidden panel keeps soft transform
    /// enabled.
    /// </summary>
    public void PanelHidden(uint documentSerialNumber, ShowPanelReason reason)
    {
    }

    public void PanelShown(uint documentSerialNumber, ShowPanelReason reason)
    {
      // Add returns false for a panel that is already in the set. Enabled is turned on only when
      // this panel is newly added and is the only one, so showing a second panel changes nothing.
      if (s_openPanels.Add(this) && s_openPanels.Count == 1)
      {
        SoftTransformPanelViewModel.Instance.Enabled = true;
      }
    }

    protected override void Dispose(bool disposing)
    {
      if (disposing)
      {
        // Disposal drops the panel from the set but does not change Enabled, even if the set
        // becomes empty.
        s_openPanels.Remove(this);
      }
      base.Dispose(disposing);
    }

  }
}
