/*
 * Rhino side panel for the direction analysis mode. The constructor builds an Eto layout bound to
 * a DirectionAnalysisViewModel. The panel starts and stops that view model as it is shown and
 * hidden. On close it turns the analysis mode off on every object, clears a native suppression
 * flag and redraws. The flip, reverse and swap buttons run Rhino script commands. A count above
 * one on the view model selects the `_FlipAll` variant of `_Dir`.
 */
using Rhino.Display;
using Rhino.DocObjects;
using Rhino.UI;
using System;
using System.Runtime.InteropServices;
using Eto.Forms;
using Rhino.UI.Controls;
using LayoutPadding = Eto.Drawing.Padding;

namespace Commands.UI.DirectionAnalysis
{
  [Guid("9a0a0262-6e97-4bb6-a90c-4fd79301d677")]
  [RhinoPanelStyle(PanelStyles.SimpleTitleBar)]
  public class DirectionAnalysisPanel : AnalysisDisplayPanel, IHelp
  {
    /// <summary>
    /// Initialized inline so the field is never null, even when the constructor gets a null
    /// document; the constructor and PanelShown replace it per document.
    /// </summary>
    private DirectionAnalysisViewModel ViewModel = new DirectionAnalysisViewModel();
    public DirectionAnalysisPanel(Rhino.RhinoDoc doc) : base(Rhino.Display.VisualAnalysisMode.RhinoDirectionAnalysisModeId)
    {
      // A null document keeps the default view model created by the field initializer.
      if (null != doc)
        ViewModel = DirectionAnalysisViewModel.FromDoc(doc);
      // The bindings made in CreateUI (BindChecked, BindEnabled, BindDataContext) resolve against
      // this DataContext, typed as DirectionAnalysisViewModel.
      DataContext = ViewModel;
      CreateUI();
    }
    public override void PanelShown(uint documentSerialNumber, ShowPanelReason reason)
    {
      // A serial number of zero keeps the current view model instead of looking up a document.
      if (0 < documentSerialNumber)
        ViewModel = DirectionAnalysisViewModel.FromDoc(Rhino.RhinoDoc.FromRuntimeSerialNumber(documentSerialNumber));
      // The view model is started and its display visibility synced before the base class handles
      // the show.
      ViewModel.Start();
      ViewModel.SyncConduitVisibleFromState();
      base.PanelShown(documentSerialNumber, reason);
    }

    protected override void SyncDisplayToggle() => ViewModel?.SyncConduitVisibleFromState();

    public override void PanelHidden(uint documentSerialNumber, ShowPanelReason reason)
    {
      // Pairs with Start in PanelShown, so the view model only runs while the panel is visible.
      ViewModel.Stop();
      base.PanelHidden(documentSerialNumber, reason);
    }

    public override void PanelClosing(uint documentSerialNumber, bool onCloseDocument)
    {
      base.PanelClosing(documentSerialNumber, onCloseDocument);

      // Stop runs even when the document lookup below fails; in that case the objects and the
      // suppression flag are left untouched.
      ViewModel.Stop();

      var doc = Rhino.RhinoDoc.FromRuntimeSerialNumber(documentSerialNumber);
      if (null == doc)
        return;

      // Order matters: analysis is removed from the objects, then the native direction display
      // suppression is cleared, then one redraw shows the result.
      RemoveAllObjects(doc);

      UnsafeNativeMethods.CRhinoVisualAnalysisMode_SetDirectionDisplaySuppressed(documentSerialNumber, false);

      doc.Views.Redraw();
    }

    private static void RemoveAllObjects(Rhino.RhinoDoc doc)
    {
      if (null == doc)
        return;

      // If the direction analysis mode is not registered there is nothing to turn off, so views
      // are never disabled.
      var mode = Rhino.Display.VisualAnalysisMode.Find(Rhino.Display.VisualAnalysisMode.RhinoDirectionAnalysisModeId);
      if (null == mode)
        return;

      // Locked and hidden objects are included so that objects hidden or locked after being added
      // still have the mode removed.
      var settings = new ObjectEnumeratorSettings
      {
        NormalObjects = true,
        LockedObjects = true,
        HiddenObjects = true
      };

      // First disable redrawing of the views. This will prevent the redraw
      // that will occur when the visual analysis modes are disabled on each
      // object until the end of this method, where there is one last redraw.
      doc.Views.RedrawEnabled = false;

      // Enumerator won't visit any objects added during the middle of enumeration
      foreach (var rhobj in doc.Objects.GetObjectList(settings))
      {
        // Only objects already in the mode are changed, so the others are not touched.
        if (rhobj.InVisualAnalysisMode(mode))
          rhobj.EnableVisualAnalysisMode(mode, false);
      }

      // Re-enable redrawing of the views and inform them that objects may have
      // changed their appearance. This will cause the views to redraw.
      doc.Views.RedrawEnabled = true;
      doc.Views.Redraw();
    }

    /// <summary>
    /// Each flip handler calls OnAddRemoveObjects(true) first and then runs a script; the leading
    /// "!" in a Rhino macro cancels any running command.
    /// </summary>
    void OnBnClickedBFlipdirection()
    {
      OnAddRemoveObjects(true);

      ViewModel.RunScriptNoMRU("!_Flip");
    }
    void OnBnClickedBFlipu()
    {
      OnAddRemoveObjects(true);

      // With ShowUCount 3 the Dir command flips all objects in FlipU mode; with 1 or 0 it uses the
      // single UReverse option.
      if (ViewModel.ShowUCount > 1)
        ViewModel.RunScriptNoMRU("!_Dir _Mode=_FlipU _FlipAll _Enter");
      else
        ViewModel.RunScriptNoMRU("!_Dir _UReverse _Enter");
    }
    void OnBnClickedBFlipv()
    {
      OnAddRemoveObjects(true);

      if (ViewModel.ShowVCount > 1)
        ViewModel.RunScriptNoMRU("!_Dir _Mode=_FlipV _FlipAll _Enter");
      else
        ViewModel.RunScriptNoMRU("!_Dir _VReverse _Enter");
    }
    void OnBnClickedBSwapuv()
    {
      OnAddRemoveObjects(true);


      if (ViewModel.ShowSwapUVCount > 1)
        ViewModel.RunScriptNoMRU("!_Dir _Mode=_SwapUV _FlipAll _Enter");
      else
        ViewModel.RunScriptNoMRU("!_Dir _SwapUV _Enter");
    }
    void CreateUI()
    {
      var helpBtn = new ImageButton(Rhino.Resources.ResourceIds.Svg_namedItemHelpSvg, Localization.LocalizeString("Help", 3030));
      helpBtn.Click += (_, _) => CallForHelp();
      var addObjectsBtn = new ImageButton(Rhino.Resources.ResourceIds.PlusCircleSvg, Localization.LocalizeString("Add Objects", 3028));
      // ConduitVisible is switched on only when OnAddRemoveObjects returns true, but the selection
      // is rescanned either way.
      addObjectsBtn.Click += (_, _) =>
      {
        if (OnAddRemoveObjects(true))
          ViewModel.ConduitVisible = true;
        ViewModel.RescanSelectedObjects();
      };
      var removeObjectsBtn = new ImageButton(Rhino.Resources.ResourceIds.RemoveObjectsSvg, Localization.LocalizeString("Remove Objects", 3029));
      removeObjectsBtn.Click += (_, _) =>
      {
        OnAddRemoveObjects(false);
        ViewModel.RescanSelectedObjects();
      };
      var removeAllBtn = new ImageButton(Rhino.Resources.ResourceIds.Svg_namedItemDeleteHotSvg, Rhino.Resources.ResourceIds.Svg_namedItemDeleteGraySvg, Localization.LocalizeString("Remove All Objects", 4247));
      removeAllBtn.Click += (_, _) =>
      {
        // The document comes from the view model's serial number; RemoveAllObjects returns at once
        // if no document matches.
        RemoveAllObjects(Rhino.RhinoDoc.FromRuntimeSerialNumber(ViewModel.DocumentSerialNumber));
        ViewModel.RescanSelectedObjects();
      };

      var topButtonsLayout = new TopRowButtonLayout();
      topButtonsLayout.ItemPadding = 0;
      topButtonsLayout.Items.Add(addObjectsBtn);
      topButtonsLayout.Items.Add(removeObjectsBtn);
      topButtonsLayout.Items.Add(removeAllBtn);
      topButtonsLayout.Items.Add(helpBtn);

      var displayToggle = new ToggleSwitch
      {
        ToolTip = Localization.LocalizeString("Toggle Direction Analysis Display", 4240),
      };
      // Binds the switch's IsOn to the view model's ConduitVisible through the DataContext set in
      // the constructor.
      displayToggle.BindDataContext(free => free.IsOn, (DirectionAnalysisViewModel m) => m.ConduitVisible);

      // The null rows scale to fill the spare height, which centres the toggle vertically beside
      // the buttons.
      var main_layout = new TableLayout
      {
        Rows =
        {
          null,
          new TableRow(new TableCell(displayToggle, false)),
          null
        },
        Padding = new Eto.Drawing.Padding(0,5,0,0)
      };

      var top = new StackLayout
      {
        Items = { new StackLayoutItem(topButtonsLayout, true), main_layout },
        Orientation = Orientation.Horizontal,
        Spacing = 4,
        VerticalContentAlignment = Eto.Forms.VerticalAlignment.Stretch,
        Padding = new LayoutPadding(5,5,10,5)
      };

      var main = new TableLayout();
      // The checkboxes and buttons bind to view model properties, so the buttons' enabled state
      // follows FlipDirEnable, FlipUEnable, FlipVEnable and SwapUVEnable.
      var generalGroup = new RhinoPanelTableLayout { Padding = new LayoutPadding(10,0,10,10), Rows =
      {
        new TableLayout{ Rows =
        {
          new TableRow(new TableCell(new Label{Text = Localization.LocalizeString("Show", 3019)}))
        } },

        new TableLayout
        {
          Spacing = new Eto.Drawing.Size(5,5),
          Rows =
        {
          new TableRow(new TableCell(new CheckBox{Text = Localization.LocalizeString("Direction", 3020)}.BindChecked(m => m.Direction)),
            new TableCell(new Rhino.UI.Internal.TabPanels.Controls.ColorDrawable("Color", 50)
            {
              FullWidth = true
            }))
        }
        },
        new CheckBox{Text = Localization.LocalizeString("U", 3021)}.BindChecked(m => m.U),
        new CheckBox{Text = Localization.LocalizeString("V", 3022)}.BindChecked(m => m.V),
        new Button{Text = Localization.LocalizeString("Flip Direction", 3023)}.BindEnabled(m => m.FlipDirEnable).OnClick((sender, e) => OnBnClickedBFlipdirection()),
        new Button{Text = Localization.LocalizeString("Reverse U", 3024)}.BindEnabled(m => m.FlipUEnable).OnClick((sender, e) => OnBnClickedBFlipu()),
        new Button{Text = Localization.LocalizeString("Reverse V", 3025)}.BindEnabled(m => m.FlipVEnable).OnClick((sender, e) => OnBnClickedBFlipv()),
        new Button{Text = Localization.LocalizeString("Swap UV", 3026)}.BindEnabled(m => m.SwapUVEnable).OnClick((sender, e) => OnBnClickedBSwapuv())
      }
      };

      main.Rows.Add(generalGroup);
      main.Rows.Add(null);

      Content = CreateToolbarContent(top, main);
    }
    /// <summary>
    /// Reads the value of the Guid attribute on this class.
    /// </summary>
    public static Guid PanelId => typeof(DirectionAnalysisPanel).GUID;
    public string HelpUrl => @"commands/showdir.htm";
    private void CallForHelp() => RhinoHelp.Show(HelpUrl);
  }
}
