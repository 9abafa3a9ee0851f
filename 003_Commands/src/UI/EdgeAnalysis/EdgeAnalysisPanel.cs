/*
 * Hosts the tool-window panel for edge analysis. It builds an Eto layout whose buttons, toggle and
 * edge-type list are bound to an EdgeAnalysisViewModel set as DataContext. The panel's lifecycle
 * swaps in the per-document view model when shown, and on closing it removes edge analysis from
 * every object and clears the native suppression flag. Add, remove and remove-all act on document
 * objects, while the toggle and Zoom go through the view model.
 */
#pragma warning disable 1591
using System;
using System.Runtime.InteropServices;
using Rhino;
using Rhino.UI;
using Rhino.DocObjects;
using Rhino.UI.Internal.TabPanels.Controls;
using Rhino.Display;
using Eto.Forms;
using Eto.Drawing;
using Rhino.UI.Controls;
using Rhino.Resources;
namespace Commands.UI.EdgeAnalysis
{
  [Guid("C9FB93D6-C1AB-4464-AD3A-ED2A8BC1209B")]
  [RhinoPanelStyle(PanelStyles.ToolWindow)]
  public class EdgeAnalysisPanel : AnalysisDisplayPanel, IHelp
  {
    #region Members
    /// <summary>
    /// Starts as a detached instance with serial number 0, used only until a document supplies its
    /// cached view model.
    /// </summary>
    EdgeAnalysisViewModel ViewModel = new EdgeAnalysisViewModel();
    #endregion

    #region Constructors / Events
    public EdgeAnalysisPanel(RhinoDoc doc) : base(VisualAnalysisMode.RhinoEdgeAnalysisModeId)
    {
      // With no document the default instance stays, so bindings still have a DataContext.
      if (null!=doc)
        ViewModel = EdgeAnalysisViewModel.FromDoc(doc);
      DataContext = ViewModel;
      CreateUI();
    }

    /// <summary>
    /// A serial number of 0 keeps the current view model; otherwise the document's cached instance
    /// replaces it, which is null if the number resolves to no document. The re-sync then makes
    /// bound controls re-read ConduitVisible from native state.
    /// </summary>
    public override void PanelShown(uint documentSerialNumber, ShowPanelReason reason)
    {
      if( 0u < documentSerialNumber )
      {
        ViewModel = EdgeAnalysisViewModel.FromDoc(Rhino.RhinoDoc.FromRuntimeSerialNumber(documentSerialNumber));
      }
      ViewModel?.SyncConduitVisibleFromState();
      // Paired with the removal in PanelHidden, so the handler is attached only while the panel is
      // shown.
      Rhino.RhinoDoc.DocumentPropertiesChanged += RhinoDoc_DocumentPropertiesChanged;
      base.PanelShown(documentSerialNumber, reason);
    }

    protected override void SyncDisplayToggle()
    {
      ViewModel?.SyncConduitVisibleFromState();
    }

    public override void PanelHidden(uint documentSerialNumber, ShowPanelReason reason)
    {
      Rhino.RhinoDoc.DocumentPropertiesChanged -= RhinoDoc_DocumentPropertiesChanged;
      base.PanelHidden(documentSerialNumber, reason);
    }

    /// <summary>
    /// Base handling runs first; then, for a live document, every object leaves edge analysis and
    /// suppression is cleared so edge display is not left off, followed by one redraw.
    /// </summary>
    public override void PanelClosing(uint documentSerialNumber, bool onCloseDocument)
    {
      base.PanelClosing(documentSerialNumber, onCloseDocument);
      var doc = Rhino.RhinoDoc.FromRuntimeSerialNumber(documentSerialNumber);
      if (null != doc)
      {
        RemoveAllObjects(doc);
        UnsafeNativeMethods.CRhinoVisualAnalysisMode_SetEdgeDisplaySuppressed(documentSerialNumber, false);
        doc.Views.Redraw();
      }
    }

    #endregion

    #region Methods
    private static void RemoveAllObjects(RhinoDoc doc)
    {
      if (null == doc)
        return;
      // If the edge analysis mode is not registered there is nothing to remove.
      var mode = VisualAnalysisMode.Find(VisualAnalysisMode.RhinoEdgeAnalysisModeId);
      if (null == mode)
        return;
      // Locked and hidden objects are included so objects that cannot be seen or picked also leave
      // the mode.
      ObjectEnumeratorSettings settings = new ObjectEnumeratorSettings
      {
        NormalObjects = true,
        LockedObjects = true,
        HiddenObjects = true
      };
      // Redraw is held off while the loop changes each object, then re-enabled for a single redraw
      // at the end.
      doc.Views.RedrawEnabled = false;
      var rhobjs = doc.Objects.GetObjectList(settings);
      foreach (var rhobj in rhobjs)
      {
        if (rhobj.InVisualAnalysisMode(mode))
          rhobj.EnableVisualAnalysisMode(mode, false);
      }
      doc.Views.RedrawEnabled = true;
      doc.Views.Redraw();
    }

    private void RhinoDoc_DocumentPropertiesChanged(object sender, DocumentEventArgs e)
    {
      bool UIProcess = RhinoApp.IsOnMainThread;
    }

    public void OnZoom()
    {
      ViewModel.Zoom();
    }

    private void CreateUI()
    {
      var help_button = new ImageButton(ResourceIds.Svg_namedItemHelpSvg, Localization.LocalizeString("Help", 3162));
      help_button.Click += (sender, e) => CallForHelp();

      var add_button = new ImageButton(ResourceIds.PlusCircleSvg, Localization.LocalizeString("Add Objects", 3163));
      // Adding objects switches the display back on only when OnAddRemoveObjects reports success;
      // removing leaves the toggle as it is.
      add_button.Click += (sender, e) =>
      {
        if (OnAddRemoveObjects(true))
          ViewModel.ConduitVisible = true;
      };

      var remove_button = new ImageButton(ResourceIds.RemoveObjectsSvg, Localization.LocalizeString("Remove Objects", 3164));
      remove_button.Click += (sender, e) => OnAddRemoveObjects(false);

      var remove_all_button = new ImageButton(ResourceIds.Svg_namedItemDeleteHotSvg, ResourceIds.Svg_namedItemDeleteGraySvg, Localization.LocalizeString("Remove All Objects", 4249));
      // The document is resolved from the view model's serial number at click time; if that yields
      // no document, RemoveAllObjects returns without work.
      remove_all_button.Click += (sender, e) => RemoveAllObjects(Rhino.RhinoDoc.FromRuntimeSerialNumber(ViewModel.DocumentSerialNumber));

      var top_row = new TopRowButtonLayout();
      top_row.ItemPadding = 0;
      top_row.Items.Add(add_button);
      top_row.Items.Add(remove_button);
      top_row.Items.Add(remove_all_button);
      top_row.Items.Add(help_button);

      var toggle = new ToggleSwitch { ToolTip = Localization.LocalizeString("Toggle Edge Analysis Display", 4241) };
      // IsOn tracks ConduitVisible, which reads and writes the inverted native suppression flag.
      toggle.BindDataContext(c => c.IsOn, (EdgeAnalysisViewModel m) => m.ConduitVisible);

      var toggle_layout = new TableLayout { Padding = new Padding(0, 5, 0, 0) };
      // The empty rows above and below act as spacers that center the toggle vertically.
      toggle_layout.Rows.Add(null);
      toggle_layout.Rows.Add(new TableRow(new TableCell(toggle, false)));
      toggle_layout.Rows.Add(null);

      var toolbar = new StackLayout
      {
        Orientation = Orientation.Horizontal,
        Padding = new Padding(5, 5, 10, 5),
        Spacing = 4,
        VerticalContentAlignment = VerticalAlignment.Top,
        Items = { new StackLayoutItem(top_row, true), toggle_layout }
      };

      var edges_list = new RadioButtonList
      {
        Spacing = new Size(5, 5),
        Orientation = Orientation.Vertical
      };
      // Item order defines the index stored in ShowEdges: 0 all, 1 naked, 2 non-manifold, matching
      // the range the view model accepts and the zoom command it picks.
      edges_list.Items.Add(Localization.LocalizeString("All edges", 3165));
      edges_list.Items.Add(Localization.LocalizeString("Naked edges", 3166));
      edges_list.Items.Add(Localization.LocalizeString("Non-manifold edges", 3167));
      edges_list.SelectedIndexBinding.BindDataContext((EdgeAnalysisViewModel m) => m.ShowEdges);

      var zoom_button = new Button { Text = Localization.LocalizeString("Zoom", 3168) };
      zoom_button.Click += (sender, args) => OnZoom();
      // Zoom stays disabled while All edges is selected, matching Zoom's own early return when
      // ShowEdges is 0.
      zoom_button.BindDataContext(c => c.Enabled, (EdgeAnalysisViewModel m) => m.ShowEdgesEnabled);

      var color_drawable = new ColorDrawable("ShowEdgeColor", 1, 1);
      color_drawable.FullWidth = true;

      var color_layout = new TableLayout { Spacing = RhinoLayout.Spacing(RhinoLayout.SpacingType.LabelToControl) };
      color_layout.Rows.Add(new TableRow(new Label { Text = Localization.LocalizeString("Edge color", 3171) }, color_drawable));

      var settings_layout = new RhinoPanelTableLayout { Padding = new Padding(10, 0, 10, 10) };
      settings_layout.Rows.Add(edges_list);
      settings_layout.Rows.Add(color_layout);
      settings_layout.Rows.Add(zoom_button);
      // The trailing empty row takes the leftover height so the controls stay at the top.
      settings_layout.Rows.Add(null);

      Content = CreateToolbarContent(toolbar, settings_layout);
    }

    #endregion


    public static Guid PanelId
    {
      // Reads the GUID from the Guid attribute on this class.
      get { return typeof(EdgeAnalysisPanel).GUID ; }
    }

    #region IHelp Implementation
    public string HelpUrl { get { return "commands/showedges.htm"; } }

    private void CallForHelp()
    {
      RhinoHelp.Show(HelpUrl);
    }
    #endregion
  }

}
