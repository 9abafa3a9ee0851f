/*
 * Hosts the end analysis panel, which binds a per-document view model to buttons, four checkboxes,
 * a display toggle, a color swatch and a zoom button. The view model is cached in the document's
 * runtime data, so each time the panel is shown for a document it reuses that document's settings
 * object and resets DataContext to it. The add and remove buttons go through the base panel's
 * OnAddRemoveObjects. Remove All walks normal, locked and hidden objects and turns the end
 * analysis mode off for each one that has it. Closing the panel does the same cleanup, clears the
 * end display suppression flag and redraws.
 */
using Eto.Drawing;
using Eto.Forms;
using Rhino;
using Rhino.DocObjects;
using Rhino.Display;
using Rhino.Resources;
using Rhino.UI;
using Rhino.UI.Controls;
using Rhino.UI.Internal.TabPanels.Controls;
using System;
using System.Linq.Expressions;
using System.Runtime.InteropServices;

namespace Commands.UI.EndAnalysis
{
  [Rhino.UI.RhinoPanelStyle(PanelStyles.OnTop)]
  [Guid("4C2D9EED-BC64-48BA-B910-40A0E65C0AE3")]
  public class EndAnalysisPanel : AnalysisDisplayPanel, IHelp
  {
    /// <summary>
    /// Starts as a document-less model so the bindings have a target when the constructor gets a
    /// null doc; it is replaced by the document's shared model when a document is known.
    /// </summary>
    private EndAnalysisViewModel ViewModel = new EndAnalysisViewModel();

    public EndAnalysisPanel(Rhino.RhinoDoc doc)
      : base(Rhino.Display.VisualAnalysisMode.RhinoEndAnalysisModeId)
    {
      // FromDoc stores the model in the document's RuntimeData, so every panel built for one
      // document shares the same model and its settings.
      if (doc != null)
        ViewModel = EndAnalysisViewModel.FromDoc(doc);

      DataContext = ViewModel;

      CreateUI();
    }

    public static Guid PanelId => typeof(EndAnalysisPanel).GUID;

    public override void PanelShown(uint documentSerialNumber, ShowPanelReason reason)
    {
      // A serial number of zero is treated as no document, and the previous model stays bound.
      if (0 < documentSerialNumber)
      {
        ViewModel = EndAnalysisViewModel.FromDoc(RhinoDoc.FromRuntimeSerialNumber(documentSerialNumber));
        DataContext = ViewModel;
        // The suppression flag lives in native state and can change without the model's setter
        // running, so the toggle is told to re-read it.
        ViewModel.SyncConduitVisibleFromState();
      }
      // Paired with the unsubscribe in PanelHidden so repeated show and hide cycles don't stack
      // handlers.
      RhinoDoc.DocumentPropertiesChanged += RhinoDoc_DocumentPropertiesChanged;

      base.PanelShown(documentSerialNumber, reason);
    }

    protected override void SyncDisplayToggle()
    {
      ViewModel?.SyncConduitVisibleFromState();
    }

    public override void PanelHidden(uint documentSerialNumber, ShowPanelReason reason)
    {
      RhinoDoc.DocumentPropertiesChanged -= RhinoDoc_DocumentPropertiesChanged;

      base.PanelHidden(documentSerialNumber, reason);
    }

    public override void PanelClosing(uint documentSerialNumber, bool onCloseDocument)
    {
      base.PanelClosing(documentSerialNumber, onCloseDocument);

      // The document may already be gone when its panel closes; in that case there is nothing to
      // clean up.
      RhinoDoc doc = RhinoDoc.FromRuntimeSerialNumber(documentSerialNumber);
      if (doc == null)
        return;

      RemoveAllObjects(doc);

      // Resets the per-document flag written by the display toggle, so the suppression does not
      // outlive the panel.
      UnsafeNativeMethods.CRhinoVisualAnalysisMode_SetEndDisplaySuppressed(documentSerialNumber, false);
      doc.Views.Redraw();
    }

    static void RemoveAllObjects(RhinoDoc doc)
    {
      if (doc is null)
        return;

      var endAnalysisMode = VisualAnalysisMode.Find(VisualAnalysisMode.RhinoEndAnalysisModeId);
      if (endAnalysisMode is null)
        return;

      // Locked and hidden objects are included so they lose the mode too; objects outside these
      // three categories are not visited.
      var settings = new ObjectEnumeratorSettings
      {
        NormalObjects = true,
        LockedObjects = true,
        HiddenObjects = true,
      };

      // Redrawing is switched off for the loop so each EnableVisualAnalysisMode call doesn't
      // trigger a redraw; a single redraw follows at the end.
      doc.Views.RedrawEnabled = false;
      // Remove from all objects that are currently in this mode.
      foreach (var obj in doc.Objects.GetObjectList(settings))
      {
        if (obj.InVisualAnalysisMode(endAnalysisMode))
          obj.EnableVisualAnalysisMode(endAnalysisMode, false);
      }
      doc.Views.RedrawEnabled = true;
      doc.Views.Redraw();
    }

    private void RhinoDoc_DocumentPropertiesChanged(object sender, DocumentEventArgs e)
    {
    }

    /// <summary>
    /// Zooms into the existing End points.
    /// </summary>
    public void OnZoom()
    {
      ViewModel.Zoom();
    }

    private void CreateUI()
    {
      // HELP button
      var helpButton = new ImageButton(Rhino.Resources.ResourceIds.Svg_namedItemHelpSvg, Localization.LocalizeString("Help", 3184));
      helpButton.Click += (_, _) => this.CallForHelp();

      // ADD OBJECTS
      var addObjectsButton = new ImageButton(ResourceIds.PlusCircleSvg, Localization.LocalizeString("Add Objects", 3185));
      addObjectsButton.Click += delegate
      {
        // The display is switched on only when objects were actually added, so adding objects
        // while the display is suppressed makes them visible; removing objects leaves the toggle
        // as it is.
        if (OnAddRemoveObjects(true))
          ViewModel.ConduitVisible = true;
      };

      // REMOVE OBJECTS
      var removeObjectsButton = new ImageButton(ResourceIds.RemoveObjectsSvg, Localization.LocalizeString("Remove Objects", 3186));
      removeObjectsButton.Click += (_, _) => OnAddRemoveObjects(false);

      // REMOVE ALL OBJECTS
      var removeAllObjectsButton = new ImageButton(ResourceIds.Svg_namedItemDeleteHotSvg, ResourceIds.Svg_namedItemDeleteGraySvg, Localization.LocalizeString("Remove All Objects", 4251));

      // Uses the model's document serial number rather than the active document. RemoveAllObjects
      // returns at once if the lookup yields null.
      removeAllObjectsButton.Click += (_, _) => RemoveAllObjects(RhinoDoc.FromRuntimeSerialNumber(ViewModel.DocumentSerialNumber));
      
      var topLevelButtons = new TopRowButtonLayout {
        ItemPadding = Padding.Empty,
        Items = { addObjectsButton, removeObjectsButton, removeAllObjectsButton, helpButton }
      };

      var conduitVisibleToggle = new ToggleSwitch
      {
        ToolTip = Localization.LocalizeString("Toggle End Analysis Display", 4242)
      };
      // The toggle's IsOn follows ConduitVisible, whose setter writes the inverted native
      // suppression flag.
      conduitVisibleToggle.BindDataContext<ToggleSwitch, EndAnalysisViewModel, bool>(c => c.IsOn, m => m.ConduitVisible);

      // The null rows above and below take up the spare height, which centers the toggle
      // vertically.
      TableLayout conduitVisibleToggleRow = new TableLayout {
        Padding = new Padding(0, 5, 0, 0),
        Rows = {
          null,
          new TableRow(conduitVisibleToggle),
          null
        }
      };
      
      var topStackLayout = new StackLayout
      {
        Orientation = Orientation.Horizontal,
        Padding = new Padding(5, 5, 10, 5),
        Spacing = 4,
        VerticalContentAlignment = VerticalAlignment.Stretch,
        Items = { new StackLayoutItem(topLevelButtons, true), conduitVisibleToggleRow }
      };

      var settingsLayout = new TableLayout { Padding = new Padding(10, 0, 10, 10), Spacing = new Size(0, 5) };
      
      var openCurveStarts = new EndAnalysisCheckBox { Text = Localization.LocalizeString("Open curve starts", 3188) };
      openCurveStarts.CheckedBinding.BindDataContext<EndAnalysisViewModel>(m => m.OpenCurveStarts);
      // The view model's DetermineRightClickCheckStates matches these ID strings literally, so
      // renaming one breaks right-click handling for that box.
      openCurveStarts.ID = "OpenCurveStarts";

      var openCurveEnds = new EndAnalysisCheckBox { Text = Localization.LocalizeString("Open curve ends", 3189) };
      openCurveEnds.CheckedBinding.BindDataContext<EndAnalysisViewModel>(m => m.OpenCurveEnds);
      openCurveEnds.ID = "OpenCurveEnds";

      var closedCurveSeams = new EndAnalysisCheckBox { Text = Localization.LocalizeString("Closed curve seams", 3190) };
      closedCurveSeams.CheckedBinding.BindDataContext<EndAnalysisViewModel>(m => m.ClosedCurveSeams);
      closedCurveSeams.ID = "ClosedCurveSeams";

      var polycurveJoints = new EndAnalysisCheckBox { Text = Localization.LocalizeString("Polycurve joints", 3191) };
      polycurveJoints.CheckedBinding.BindDataContext<EndAnalysisViewModel>(m => m.PolycurveJoints);
      polycurveJoints.ID = "PolycurveJoints";

      var zoomButton = new Button { Text = Localization.LocalizeString("Zoom", 3192) };
      zoomButton.Click += (sender, args) => OnZoom();
      // Enabled only while at least one of the four end types is checked; every flag setter raises
      // ZoomEndsEnabled so the button updates.
      zoomButton.BindDataContext(c => c.Enabled, (EndAnalysisViewModel m) => m.ZoomEndsEnabled);

      settingsLayout.Rows.Add(new TableLayout {
        Spacing = RhinoLayout.Spacing(RhinoLayout.SpacingType.Small),
        Rows = { openCurveStarts, openCurveEnds, closedCurveSeams, polycurveJoints }
      });

      var colorDrawable = new ColorDrawable("EndColor", 20, 1) { FullWidth = true };
      settingsLayout.Rows.Add(new TableLayout {
        Spacing = new Size(5, 0),
        Rows = { new TableRow(
          new TableCell(new Label { Text = Localization.LocalizeString("Point color", 3193) }),
          colorDrawable
        ) }
      });

      settingsLayout.Rows.Add(zoomButton);
      // The trailing null row absorbs extra height, which keeps the controls packed at the top.
      settingsLayout.Rows.Add(null);

      Content = CreateToolbarContent(topStackLayout, settingsLayout);
    }

    #region IHelp interface function

    /// <summary>
    /// A relative help path that CallForHelp passes to RhinoHelp.Show.
    /// </summary>
    public string HelpUrl
    {
      get { return "commands/showEnds.htm"; }
    }

    void CallForHelp()
    {
      RhinoHelp.Show(HelpUrl);
    }

    #endregion
  }
}
