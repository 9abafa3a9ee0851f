/*
 * Hosts a Rhino tab panel for the curvature graph visual analysis. A toolbar holds add, remove,
 * remove-all, restore-defaults and help buttons plus a display toggle, above a grid of scale,
 * density, count, hair color and U/V surface hair controls. Every control reads and writes a
 * CurvatureGraphAnalysisViewModel, which the constructor sets as DataContext and which pushes
 * edits into the application curvature graph settings. PanelShown refreshes the view model,
 * records the document serial number and subscribes to application settings changes, and
 * PanelHidden unsubscribes. PanelClosing turns the analysis mode off on the closing document's
 * objects and lifts display suppression for that document.
 */
#pragma warning disable 1591

using System;
using Eto.Drawing;
using Eto.Forms;
using Rhino;
using Rhino.Display;
using Rhino.UI;
using Rhino.UI.Controls;
using Rhino.UI.Internal.TabPanels.Controls;

namespace Commands.UI.CurvatureGraphAnalysis
{
  /// <summary>
  /// Required class GUID, used by Rhino to track the panel
  /// </summary>
  [System.Runtime.InteropServices.Guid("54D560F5-C1B2-4BBA-9534-3C00E40D3057")]
  [RhinoPanelStyle(Rhino.UI.PanelStyles.TabPageControl)]
  public class CurvatureGraphAnalysisPanel : AnalysisDisplayPanel, IHelp
  {
    /// <summary>
    /// Update runs first so that settings changed while the panel was hidden reach the controls. A
    /// serial number of 0 is skipped, so the view model keeps the document it already had.
    /// </summary>
    public override void PanelShown(uint documentSerialNumber, ShowPanelReason reason)
    {
      ViewModel.Update();
      if (documentSerialNumber > 0u)
      {
        ViewModel.DocumentSerialNumber = documentSerialNumber;
        ViewModel.SyncConduitVisibleFromState(); // to reflect panel state altered by another script
      }

      // Removing the handler before adding it keeps a single subscription when PanelShown runs
      // several times without PanelHidden in between; removing a handler that is not attached does
      // nothing.
      RhinoApp.AppSettingsChanged -= RhinoAppSettingsChanged;
      RhinoApp.AppSettingsChanged += RhinoAppSettingsChanged;

      base.PanelShown(documentSerialNumber, reason);
    }

    /// <summary>
    /// Raises the ConduitVisible notification so the bound toggle re-reads the native suppression
    /// flag. The null check covers any call that happens before the constructor assigns
    /// m_viewmodel.
    /// </summary>
    protected override void SyncDisplayToggle()
    {
      ViewModel?.SyncConduitVisibleFromState();
    }

    public override void PanelHidden(uint documentSerialNumber, ShowPanelReason reason)
    {
      // Once hidden, the panel stops refreshing the view model on application settings changes
      // until PanelShown subscribes again.
      RhinoApp.AppSettingsChanged -= RhinoAppSettingsChanged;
      base.PanelHidden(documentSerialNumber, reason);
    }

    public override void PanelClosing(uint documentSerialNumber, bool onCloseDocument)
    {
      base.PanelClosing(documentSerialNumber, onCloseDocument);

      // The lookup can yield null when the serial number no longer maps to an open document, and
      // the cleanup is then skipped.
      var doc = RhinoDoc.FromRuntimeSerialNumber(documentSerialNumber);
      if (doc == null)
        return;

      RemoveAllObjects(doc);

      // SUP-39596: restore curvature graph display on this document now that analysis is closing
      UnsafeNativeMethods.CRhinoVisualAnalysisMode_SetCurvatureGraphDisplaySuppressed(documentSerialNumber, false);
      // Suppression is cleared only after the objects have left the analysis mode, and one redraw
      // shows both changes.
      doc.Views.Redraw();
    }

    /// <summary>
    /// Returns without change when there is no document or the curvature graph mode is not
    /// registered. Locked and hidden objects are enumerated along with normal ones, so objects that
    /// were added and later locked or hidden also leave the mode.
    /// </summary>
    private static void RemoveAllObjects(RhinoDoc doc)
    {
      if (doc == null) return;

      var mode = VisualAnalysisMode.Find(VisualAnalysisMode.RhinoCurvatureGraphAnalysisModeId);
      if (mode == null) return;

      var settings = new Rhino.DocObjects.ObjectEnumeratorSettings
      {
        NormalObjects = true,
        LockedObjects = true,
        HiddenObjects = true
      };

      // Redraw stays off while each object is toggled, which avoids a redraw per object; it is
      // then turned back on and one redraw follows.
      doc.Views.RedrawEnabled = false;
      foreach (var obj in doc.Objects.GetObjectList(settings))
      {
        if (obj.InVisualAnalysisMode(mode))
          obj.EnableVisualAnalysisMode(mode, false);
      }
      doc.Views.RedrawEnabled = true;
      doc.Views.Redraw();
    }

    void RhinoAppSettingsChanged(object sender, EventArgs e)
    {
      // Events that arrive off the main thread are dropped, because Update raises property
      // notifications that drive Eto controls.
      if (!RhinoApp.IsOnMainThread)
        return;
      ViewModel.Update();
    }

    private CurvatureGraphAnalysisViewModel ViewModel => m_viewmodel;
    private CurvatureGraphAnalysisViewModel m_viewmodel;

    /// <summary>
    /// DataContext is assigned before CreateUI so that every BindDataContext call in it binds to
    /// this view model.
    /// </summary>
    public CurvatureGraphAnalysisPanel()
      : base(VisualAnalysisMode.RhinoCurvatureGraphAnalysisModeId)
    {
      DataContext = m_viewmodel = new CurvatureGraphAnalysisViewModel();

      CreateUI();
    }

    void CreateUI()
    {
      //
      // Toolbar content
      //
      var currentPosition = new PointF(0, 0);
      // The help and restore-defaults buttons share currentPosition and this threshold. A press
      // counts only when the pointer moves less than 5 units between down and up: down at (10,10)
      // and up at (13,14) gives a delta of 5, which is not less than 5, so nothing happens.
      float triggerThreshold = 5;

      var button_help = new ImageButton(Rhino.Resources.ResourceIds.Svg_namedItemHelpSvg, Localization.LocalizeString("Help", 3010));
      button_help.MouseDown += (_, e) =>
      {
        currentPosition = Mouse.Position;

        e.Handled = true;
      };
      button_help.MouseUp += (_, e) =>
      {
        // The position is reset to the origin after each release so the next press starts fresh.
        var delta = CurvatureGraphAnalysisPanel.GetDelta(currentPosition, Mouse.Position);
        if (delta < triggerThreshold)
          CallForHelp();

        currentPosition = new PointF(0, 0);

        e.Handled = true;
      };

      var button_addobjects = new ImageButton(Rhino.Resources.ResourceIds.PlusCircleSvg, Localization.LocalizeString("Add Objects", 3011));
      button_addobjects.Click += (_, __) =>
      {
        // The display is switched on only when the add succeeds, so adding objects also makes a
        // suppressed graph visible again.
        if (OnAddRemoveObjects(true))
          ViewModel.ConduitVisible = true;
      };

      var button_removeobjects = new ImageButton(Rhino.Resources.ResourceIds.RemoveObjectsSvg, Localization.LocalizeString("Remove Objects", 3012));
      button_removeobjects.Click += (_, __) =>
      {
        OnAddRemoveObjects(false);
      };

      var button_restore_defaults = new ImageButton(Rhino.Resources.ResourceIds.Svg_namedItemRestoreHotSvg, Localization.LocalizeString("Restore Defaults", 3013));

      var button_remove_all = new ImageButton(Rhino.Resources.ResourceIds.Svg_namedItemDeleteHotSvg, Rhino.Resources.ResourceIds.Svg_namedItemDeleteGraySvg, Localization.LocalizeString("Remove All Objects", 4255));
      button_remove_all.Click += (_, __) =>
      {
        // Uses the serial number stored by PanelShown; RemoveAllObjects does nothing when that
        // yields no document.
        RemoveAllObjects(RhinoDoc.FromRuntimeSerialNumber(ViewModel.DocumentSerialNumber));
      };

      var toolbar = new TopRowButtonLayout { ItemPadding = 0 };
      toolbar.Items.Add(button_addobjects);
      toolbar.Items.Add(button_removeobjects);
      toolbar.Items.Add(button_remove_all);
      toolbar.Items.Add(button_restore_defaults);
      toolbar.Items.Add(button_help);
      var toggle_display = new ToggleSwitch
      {
        ToolTip = Localization.LocalizeString("Toggle Curvature Graph Display", 4239),
      };
      // Flipping the switch sets ConduitVisible, which writes the native suppression flag for the
      // view model's document.
      toggle_display.BindDataContext(
        c => c.IsOn,
        (CurvatureGraphAnalysisViewModel m) => m.ConduitVisible
      );
      // The toolbar item expands to take the spare width. The null rows above and below the toggle
      // center it vertically.
      var toolbarContent = new StackLayout
      {
        Orientation = Orientation.Horizontal,
        Padding = new Padding(5, 5, 10, 5),
        Spacing = 4,
        VerticalContentAlignment = VerticalAlignment.Stretch,
        Items =
        {
          new StackLayoutItem(toolbar, true),
          new TableLayout
          {
            Padding = new Padding(0, 5, 0, 0),
            Rows =
            {
              null,
              new TableRow(toggle_display),
              null,
            }
          }
        }
      };

      //
      // Internal content
      //
      var contentPanel = new RhinoPanelTableLayout
      {
        Padding = new Padding(10, 0, 10, 10),
      };
      int box_w = 50;
      int box_h = Rhino.Runtime.HostUtils.RunningOnOSX
        ? -1 // do not force a fixed height on macOS; NSTextField uses a taller intrinsic
             // size than Windows at the same nominal points, so -1 lets the cell return its natural height.
        : 22;
      var ns_display_scale = new NumericUpDownWithUnitParsing(true)
      {
        ValueUpdateMode = NumericUpDownWithUnitParsingUpdateMode.FocusLost_ValueEdit,
        Size = new Size(box_w, box_h)
      };
      ns_display_scale.BindDataContext(
        c => c.Value,
        (CurvatureGraphAnalysisViewModel m) => m.HairScale
      );
      // Scale accepts 0 to 200; restore defaults sets it to 100.
      ns_display_scale.MinValue = 0;
      ns_display_scale.MaxValue = 200;
      contentPanel.Rows.Add(new TableRow(
        new TableCell(new Label { Text = Localization.LocalizeString("Scale", 3014) }),
        new TableCell(ns_display_scale)
      ));

      var ns_hair_density = new NumericUpDownWithUnitParsing(true)
      {
        ValueUpdateMode = NumericUpDownWithUnitParsingUpdateMode.FocusLost_ValueEdit,
        Size = new Size(box_w, box_h)
      };
      ns_hair_density.BindDataContext(
        c => c.Value,
        (CurvatureGraphAnalysisViewModel m) => m.HairDensity
      );
      ns_hair_density.MinValue = 0;
      ns_hair_density.MaxValue = 100;
      contentPanel.Rows.Add(new TableRow(
        new TableCell(new Label { Text = Localization.LocalizeString("Density", 3015) }),
        new TableCell(ns_hair_density)
      ));

      var ns_wire_density = new NumericUpDownWithUnitParsing(true)
      {
        ValueUpdateMode = NumericUpDownWithUnitParsingUpdateMode.FocusLost_ValueEdit,
        Size = new Size(box_w, box_h)
      };
      ns_wire_density.BindDataContext(
        c => c.Value,
        (CurvatureGraphAnalysisViewModel m) => m.WireDensity
     );
      // Count accepts -1 to 10, and restore defaults sets it to -1, the lower bound.
      ns_wire_density.MinValue = -1;
      ns_wire_density.MaxValue = 10;
      contentPanel.Rows.Add(new TableRow(
        new TableCell(new Label { Text = Localization.LocalizeString("Count", 3016) }),
        new TableCell(ns_wire_density)
      ));

      //
      // Curve graph hair color
      //

      var box_height = Rhino.Runtime.HostUtils.RunningOnOSX ? 14 : 18;
      // The key string matches the view model property CurveHairColor. The color controls have no
      // BindDataContext call here.
      var color_crv_hair = new ColorDrawable("CurveHairColor", ColorDrawableMode.Color, box_height);
      color_crv_hair.FullWidth = true;
      contentPanel.Rows.Add(new TableRow(
        new TableCell(new Label { Text = Localization.LocalizeString("Curve hair", 3017) }),
        new TableCell(color_crv_hair)
      ));

      //
      // Surface curvature graph hair color
      //


      var chk_show_u_hairs = new CheckBox { Text = "U" };
      chk_show_u_hairs.BindDataContext(
        c => c.Checked,
        (CurvatureGraphAnalysisViewModel m) => m.ShowSrfuHair
      );

      var color_uhair = new ColorDrawable("SrfuHairHairColor", ColorDrawableMode.Color, box_height);
      color_uhair.FullWidth = true;


      var chk_show_v_hairs = new CheckBox { Text = "V" };
      chk_show_v_hairs.BindDataContext(
        c => c.Checked,
        (CurvatureGraphAnalysisViewModel m) => m.ShowSrfvHair
      );

      var color_vhair = new ColorDrawable("SrfvHairHairColor", ColorDrawableMode.Color, box_height);
      color_vhair.FullWidth = true;

      // A header row with an empty second cell is followed by one row each for U and V, pairing
      // each show checkbox with its color.
      contentPanel.Rows.Add(new TableRow(new TableCell(new Label { Text = Localization.LocalizeString("Surface hair", 3018) }), null));
      contentPanel.Rows.Add(new TableRow(chk_show_u_hairs, color_uhair));
      contentPanel.Rows.Add(new TableRow(chk_show_v_hairs, color_vhair));


      button_restore_defaults.MouseDown += (_, e) =>
      {
        currentPosition = Mouse.Position;

        e.Handled = true;
      };
      button_restore_defaults.MouseUp += (_, e) =>
      {
        var delta = CurvatureGraphAnalysisPanel.GetDelta(currentPosition, Mouse.Position);
        RhinoApp.WriteLine(delta.ToString());
        if (delta < triggerThreshold)
        {
          //
          // Restore visual analysis graph settings
          //
          ns_display_scale.Value = 100;

          chk_show_u_hairs.Checked = true;
          chk_show_v_hairs.Checked = true;

          ns_hair_density.Value = 1;
          ns_wire_density.Value = -1;

          color_crv_hair.FillColor = Colors.White;
          color_uhair.FillColor = Colors.White;
          color_vhair.FillColor = Colors.White;

          Invalidate();
        }

        currentPosition = new PointF(0, 0);

        e.Handled = true;
      };


      // Keep last row for column stretching
      contentPanel.Rows.Add(null);

      //
      // Create panel content
      //
      Content = CreateToolbarContent(toolbarContent, contentPanel);
    }

    /// <summary>
    /// Returns the GUID given in the class attribute, which is also the identity Rhino uses for the
    /// panel.
    /// </summary>
    public static Guid PanelId => typeof(CurvatureGraphAnalysisPanel).GUID;

    #region IHelp

    /// <summary>
    /// A relative help topic path, passed unchanged to RhinoHelp.Show.
    /// </summary>
    public string HelpUrl => "commands/curvaturegraph.htm";

    void CallForHelp()
    {
      RhinoHelp.Show(HelpUrl);
    }

    #endregion // IHelp

    /// <summary>
    /// Returns the straight-line distance between the two points; (0,0) to (3,4) gives 5.
    /// </summary>
    internal static float GetDelta(PointF a, PointF b)
    {
      var x = b.X - a.X;
      var y = b.Y - a.Y;

      return (float)Math.Sqrt(x * x + y * y);
    }
  }
}
