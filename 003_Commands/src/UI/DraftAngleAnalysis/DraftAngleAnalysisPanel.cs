/*
 * Runs a Rhino docked panel that controls the draft angle visual analysis and builds draft curves
 * from it. Two view models drive the Eto controls: a shared static instance is the panel's
 * DataContext and holds the range, projection choice and curve flags, while the per-document
 * instance in vm backs the display toggle, the Set button and the Create Draft Curves button.
 * Checkbox handlers and the create click copy the static flags into vm before curves are made.
 * Showing the panel subscribes to document property changes and hiding it unsubscribes, while
 * closing takes every object out of the analysis mode and clears the native display suppression
 * flag.
 */
using System;
using System.Runtime.InteropServices;

using Eto.Drawing;
using Eto.Forms;

using Rhino;
using Rhino.UI;
using Rhino.UI.Controls;
using Rhino.Display;
using Rhino.DocObjects;
using Rhino.Resources;
using Rhino.Runtime;

namespace Commands.UI.DraftAngleAnalysis
{
  /// <summary>
  /// PanelId reads this attribute through typeof(...).GUID, so this value is the panel's identity.
  /// </summary>
  [Guid("F814F8D8-EEC0-46FD-8585-E0E8486AB84D")]
  [RhinoPanelStyle(PanelStyles.TransparentBackground)]
  public class DraftAngleAnalysisPanel : AnalysisDisplayPanel, IHelp
  {
    public override void PanelShown(uint documentSerialNumber, ShowPanelReason reason)
    {
      // Only the first Initialized show rebinds vm to the document's view model; later shows keep
      // whatever vm already holds.
      if (reason == ShowPanelReason.Initialized)
      {
        DraftAngleAnalysisStaticViewModel svm = DraftAngleAnalysisStaticViewModel.Instance;
        // A serial number of zero skips the lookup, leaving vm as chosen in CreateUI.
        if (documentSerialNumber > 0)
        {
          vm = DraftAngleAnalysisViewModel.FromDoc(RhinoDoc.FromRuntimeSerialNumber(documentSerialNumber));
          vm.SyncConduitVisibleFromState();
        }
        // With a null Instance the null-conditional gives a null int?, the comparison is false and
        // nothing is applied.
        if (svm?.SelectedProjectionOptionIndex == (int)DraftAngleAnalysisStaticViewModel.ViewProjectionOption.ViewProjection)
        {
          svm?.SetViewProjectionClick();
        }
      }

      // always need to resubscribe
      RhinoDoc.DocumentPropertiesChanged += RhinoDoc_DocumentPropertiesChanged;
      base.PanelShown(documentSerialNumber, reason);
    }

    /// <summary>
    /// vm can be null here, so the sync is skipped rather than throwing.
    /// </summary>
    protected override void SyncDisplayToggle()
    {
      vm?.SyncConduitVisibleFromState();
    }

    public override void PanelHidden(uint documentSerialNumber, ShowPanelReason reason)
    {
      // Pairs with the subscription in PanelShown, which adds one handler on every show; without
      // this the handlers would pile up across show and hide cycles.
      RhinoDoc.DocumentPropertiesChanged -= RhinoDoc_DocumentPropertiesChanged;
      base.PanelHidden(documentSerialNumber, reason);
    }

    public override void PanelClosing(uint documentSerialNumber, bool onCloseDocument)
    {
      // The base runs first, and cleanup is skipped when the serial number no longer maps to a
      // document.
      base.PanelClosing(documentSerialNumber, onCloseDocument);
      var doc = RhinoDoc.FromRuntimeSerialNumber(documentSerialNumber);
      if (doc == null) return;

      RemoveAllObjects(doc);
      // Leaves the document with draft angle display no longer suppressed once the panel goes
      // away.
      UnsafeNativeMethods.CRhinoVisualAnalysisMode_SetDraftAngleDisplaySuppressed(documentSerialNumber, false);
      doc.Views.Redraw();
    }

    /// <summary>
    /// Turns the draft angle mode off on every normal, locked and hidden object that has it, and
    /// returns without change on a null document or when the mode is not registered.
    /// </summary>
    private static void RemoveAllObjects(RhinoDoc doc)
    {
      if (doc == null) return;

      var mode = VisualAnalysisMode.Find(VisualAnalysisMode.RhinoDraftAngleAnalysisModeId);
      if (mode == null) return;

      var oes = new ObjectEnumeratorSettings { NormalObjects = true, LockedObjects = true, HiddenObjects = true };

      // Redraw is held off during the loop so each object switched off does not repaint the views;
      // one redraw follows at the end.
      doc.Views.RedrawEnabled = false;
      foreach (var obj in doc.Objects.GetObjectList(oes))
      {
        if (obj.InVisualAnalysisMode(mode))
        {
          obj.EnableVisualAnalysisMode(mode, false);
        }
      }
      doc.Views.RedrawEnabled = true;
      doc.Views.Redraw();
    }

    void RhinoDoc_DocumentPropertiesChanged(object sender, DocumentEventArgs e)
    {
      // Events raised off the main thread are dropped because the dropdown must be touched on the
      // UI thread.
      if (!RhinoApp.IsOnMainThread) return;
      // Destination mode pulls the current option list and index from the view model into the
      // dropdown.
      m_dd_view_projection.UpdateBindings(BindingUpdateMode.Destination);
    }

    readonly ImageView m_gradient = new ImageView();
    /// <summary>
    /// Starts as a standalone instance so handlers have a target before any document is known;
    /// CreateUI and PanelShown may replace it, and the lambdas read the field, so they see the
    /// replacement.
    /// </summary>
    DraftAngleAnalysisViewModel vm = new DraftAngleAnalysisViewModel();
    /// <summary>
    /// Replaced by a new DropDown in CreateUI before any binding is attached.
    /// </summary>
    DropDown m_dd_view_projection = new DropDown();

    public DraftAngleAnalysisPanel(RhinoDoc doc)
      : base(VisualAnalysisMode.RhinoDraftAngleAnalysisModeId)
    {
      CreateUI();
    }
    void CreateUI()
    {
      // Create all layouts
      #region Top Row

      var btn_help = new ImageButton(ResourceIds.Svg_namedItemHelpSvg, Localization.LocalizeString("Help", 3122));
      btn_help.Click += (_, _) => CallForHelp();

      var btn_add = new ImageButton(ResourceIds.PlusCircleSvg, Localization.LocalizeString("Add Objects", 3123));
      // The conduit is made visible only when the add operation reports success.
      btn_add.Click += (_, _) =>
      {
        if (OnAddRemoveObjects(true))
        {
          vm.ConduitVisible = true;
        }
      };
      var btn_remove = new ImageButton(ResourceIds.RemoveObjectsSvg, Localization.LocalizeString("Remove Objects", 3124));
      btn_remove.Click += (_, _) => OnAddRemoveObjects(false);
      var btn_delete = new ImageButton(ResourceIds.Svg_namedItemDeleteHotSvg, ResourceIds.Svg_namedItemDeleteGraySvg, Localization.LocalizeString("Remove All Objects", 4248));
      // Uses the document of the current vm; an unknown serial number gives a null document, which
      // RemoveAllObjects ignores.
      btn_delete.Click += (_, _) => RemoveAllObjects(RhinoDoc.FromRuntimeSerialNumber(vm.DocumentSerialNumber));
      var btn_mesh = new ImageButton(ResourceIds.Svg_MeshFromSurfacePolysurfaceSvg, Localization.LocalizeString("Adjust Mesh", 3125));
      btn_mesh.Click += (_, _) => vm?.AdjustMesh();

      var topOptionsLayout = new TopRowButtonLayout
      {
        ItemPadding = 0
      };
      topOptionsLayout.Items.Add(btn_add);
      topOptionsLayout.Items.Add(btn_remove);
      topOptionsLayout.Items.Add(btn_delete);
      topOptionsLayout.Items.Add(btn_mesh);
      topOptionsLayout.Items.Add(btn_help);

      var toggleDataContext = new ToggleSwitch()
      {
        ToolTip = Localization.LocalizeString("Toggle Draft Angle Analysis Display", 4233)
      };
      // Resolves against vm, not the static model, because this control's DataContext is set to vm
      // at the end of CreateUI.
      toggleDataContext.BindDataContext(c => c.IsOn, (DraftAngleAnalysisViewModel m) => m.ConduitVisible);

      var toggleAndScaleStrip = new TableLayout
      {
        Padding = new Padding(0, 5, 0, 0),
        Rows =
        {
          null,
          new TableRow(
            new TableCell(toggleDataContext)
          ),
          null
        }
      };

      var topLayout = new StackLayout
      {
        Orientation = Orientation.Horizontal,
        Spacing = 4,
        Padding = new Padding(5, 5, 10, 5),
        VerticalContentAlignment = VerticalAlignment.Stretch,
        Items = { new StackLayoutItem(topOptionsLayout, expand: true), toggleAndScaleStrip }
      };
      #endregion

      var staticViewModel = DraftAngleAnalysisStaticViewModel.Instance;
      // If the static model's serial number names a live document, vm becomes that document's view
      // model before any control takes it as DataContext.
      var doc = RhinoDoc.FromRuntimeSerialNumber(staticViewModel.DocumentSerialNumber);
      if (doc != null)
      {
        vm = DraftAngleAnalysisViewModel.FromDoc(doc);
      }
      var spacing = RhinoLayout.Spacing(RhinoLayout.SpacingType.Medium);

      // Fixed size of the colour scale image that the max, mid and min labels sit beside.
      m_gradient.Size = new Size(60, 100);

      #region Range Set
      // Immediate mode pushes each typed value to MaxRange without waiting for focus loss.
      var numUpDownMax = new NumericUpDownWithUnitParsing(true)
      {
        DecimalPlaces = 1,
        ValueUpdateMode = NumericUpDownWithUnitParsingUpdateMode.Immediate
      };
      numUpDownMax.BindDataContext(c => c.Value, (DraftAngleAnalysisStaticViewModel m) => m.MaxRange);

      var lblMidRange = new Label
      {
        VerticalAlignment = VerticalAlignment.Top,
      };
      lblMidRange.BindDataContext(c => c.Text, (DraftAngleAnalysisStaticViewModel m) => m.MidRange);

      var numUpDownMin = new NumericUpDownWithUnitParsing(true)
      {
        DecimalPlaces = 1,
        ValueUpdateMode = NumericUpDownWithUnitParsingUpdateMode.Immediate
      };
      numUpDownMin.BindDataContext(c => c.Value, (DraftAngleAnalysisStaticViewModel m) => m.MinRange);
      
      // Only the middle row scales, so the max field stays at the top and the min field at the
      // bottom, spanning the height of the gradient image.
      var layoutRange = new TableLayout
      {
        Spacing = new Size(6, 6),
        Padding = new Padding(0, 18, 0, 20),
        Rows = {
          new TableRow(
            new TableCell(numUpDownMax)
          ),
          new TableRow(
            new TableCell(lblMidRange)
          )
          {
            ScaleHeight = true
          },
          new TableRow(
            new TableCell(numUpDownMin)
          )
          {
            ScaleHeight = false
          }
        }
      };

      var layoutGradientRange = new TableLayout
      {
        Spacing = spacing,
        Padding = new Padding(10, 0),
        Rows =
        {
          new TableRow(
            new TableCell(m_gradient),
            new TableCell(layoutRange, true)
          )
        }
      };
      #endregion

      #region View Projection Layout

      var chk_showWires = new CheckBox()
      {
        Text = Localization.LocalizeString("Show wires", 3126)
      };
      chk_showWires.BindDataContext(c => c.Checked, (DraftAngleAnalysisStaticViewModel m) => m.ShowIsoCurve);

      var chk_addDraftCurve = new CheckBox()
      {
        Text = Localization.LocalizeString("Add mid draft curve", 3127)
      };
      chk_addDraftCurve.BindDataContext(c => c.Checked, (DraftAngleAnalysisStaticViewModel m) => m.AddPartingCurves);
      // The checkbox is bound to the static model, and this handler also copies its flag into vm
      // so the per-document model follows.
      chk_addDraftCurve.CheckedChanged += (sender, args) =>
      {
        vm.AddPartingCurves = staticViewModel.AddPartingCurves;
      };

      var chk_addMaxDraftCurve = new CheckBox()
      {
        Text = Localization.LocalizeString("Add max. draft curve", 3128)
      };
      chk_addMaxDraftCurve.BindDataContext(c => c.Checked, (DraftAngleAnalysisStaticViewModel m) => m.AddMaxDraftCurves);
      chk_addMaxDraftCurve.CheckedChanged += (sender, args) =>
      {
        vm.AddMaxDraftCurve = staticViewModel.AddMaxDraftCurves;
      };

      var chk_addMinDraftCurve = new CheckBox()
      {
        Text = Localization.LocalizeString("Add min. draft curve", 3129)
      };
      chk_addMinDraftCurve.BindDataContext(c => c.Checked, (DraftAngleAnalysisStaticViewModel m) => m.AddMinDraftCurves);
      chk_addMinDraftCurve.CheckedChanged += (sender, args) =>
      {
        vm.AddMinDraftCurve = staticViewModel.AddMinDraftCurves;
      };

      // Captures vm as it stands at this point, after the document lookup above.
      var btn_createDraftCurve = new Button
      {
        Text = Localization.LocalizeString("Create Draft Curves", 3130),
        DataContext = vm
      };
      btn_createDraftCurve.BindDataContext(c => c.Enabled, (DraftAngleAnalysisViewModel m) => m.EnablePartingLineButton);
      // Re-copies all three curve flags before building, so vm matches the checkboxes even if a
      // change event was missed, then uses the static direction vector and range.
      btn_createDraftCurve.Click += (sender, args) =>
      {
        if (vm == null)
        {
          return;
        }
        vm.AddMaxDraftCurve = staticViewModel.AddMaxDraftCurves;
        vm.AddMinDraftCurve = staticViewModel.AddMinDraftCurves;
        vm.AddPartingCurves = staticViewModel.AddPartingCurves;
        vm.AddPartingLine(staticViewModel.DirectionVector, staticViewModel.MaxRange, staticViewModel.MinRange);
      };

      // allow bind to pull overrides
      m_dd_view_projection = new DropDown();

      m_dd_view_projection.BindDataContext(c => c.DataStore, (DraftAngleAnalysisStaticViewModel m) => m.ViewProjectionsOptionList);
      m_dd_view_projection.BindDataContext(c => c.SelectedIndex, (DraftAngleAnalysisStaticViewModel m) => m.SelectedProjectionOptionIndex);

      var btn_set = new Button { Text = Localization.LocalizeString("Set...", 3131) };

      btn_set.Click += (sender, args) => staticViewModel.SetViewProjectionClick();

      // Each change resets the Set button to visible with "Set..."; for example UserEdit hides it,
      // and WorkPlaneAndView, TwoDirections or View relabel it "Set", while any other option keeps
      // "Set...".
      m_dd_view_projection.SelectedIndexChanged += (sender, e) =>
      {
        btn_set.Visible = true;
        btn_set.Text = Localization.LocalizeString("Set...", 3133);
        switch ((DraftAngleAnalysisStaticViewModel.ViewProjectionOption)m_dd_view_projection.SelectedIndex)
        {
          case DraftAngleAnalysisStaticViewModel.ViewProjectionOption.UserEdit:
            btn_set.Visible = false;
            break;
          case DraftAngleAnalysisStaticViewModel.ViewProjectionOption.WorkPlaneAndView:
          case DraftAngleAnalysisStaticViewModel.ViewProjectionOption.TwoDirections:
          case DraftAngleAnalysisStaticViewModel.ViewProjectionOption.View:
            btn_set.Text = Localization.LocalizeString("Set", 3135);
            break;
        }
      };

      // Stacks the direction dropdown, the Set button in a fixed-height panel, the three curve
      // checkboxes, the create button and the wires checkbox, with a trailing null row taking the
      // spare height.
      var layout_view_projection = new RhinoPanelTableLayout
      {
        Padding = new Padding(10, 0, 10, 10),
        Rows =
        {
          new Label
          {
            Text = Localization.LocalizeString("Set direction by", 3136),
            TextAlignment = TextAlignment.Left
          },
          new TableRow(
          new TableCell(m_dd_view_projection)
          ),
          new TableRow(
            new TableCell(new Panel()
            {
              Height = HostUtils.RunningOnOSX ? 20: 22, Content = btn_set
            })
          ),
          new TableRow(new TableCell(chk_addMaxDraftCurve)),
          new TableRow(new TableCell(chk_addDraftCurve)),
          new TableRow(new TableCell(chk_addMinDraftCurve)),
          new TableRow(new TableCell(btn_createDraftCurve)),
          new TableRow(
            new TableCell(chk_showWires)
            ),
          null
        }
      };

      // Puts the gradient and range block above the projection block inside the toolbar content.
      var topLayoutC = new TableLayout()
      {
        Rows =
        {
          new TableRow(layoutGradientRange),
          new TableRow(layout_view_projection)
        }
      };
      #endregion

      // The static model becomes the inherited DataContext for every control that has none of its
      // own, so the bindings typed to DraftAngleAnalysisStaticViewModel resolve against it.
      Content = CreateToolbarContent(topLayout, topLayoutC);
      DataContext = staticViewModel;
      // Applies the current projection choice once while the panel is being built.
      staticViewModel.SetViewProjectionClick();
      m_gradient.Image = Rhino.Resources.Assets.Rhino.Eto.Bitmaps.TryGet(ResourceIds.DraftAnglePng);

      // These explicit contexts override the inherited static model, so the Set button and the
      // toggle bind to the per-document model.
      btn_set.DataContext = vm;
      toggleDataContext.DataContext = vm;
      // Wire display is switched on each time the panel is built, whatever it was before.
      staticViewModel.ShowIsoCurve = true;
    }

    /// <summary>
    /// Reads the Guid attribute on the class, so it always matches the registered panel.
    /// </summary>
    public static Guid PanelId => typeof(DraftAngleAnalysisPanel).GUID;
    public string HelpUrl => "commands/draftangleanalysis.htm";

    /// <summary>
    /// Opens the help page at the relative path given by HelpUrl.
    /// </summary>
    void CallForHelp()
    {
      RhinoHelp.Show(HelpUrl);
    }
  }
}
