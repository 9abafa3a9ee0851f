/*
 * Builds a docked panel for the curvature color analysis display and the per-document view model
 * behind it. The panel lays out Eto controls and binds them to the view model only once PanelShown
 * receives a document serial number; until then it holds a placeholder instance. The view model
 * keeps four curvature ranges and a style index, and its Max, Min and Mid strings read or write
 * whichever range the style selects. Every change is written to the static curvature analysis
 * settings and followed by a redraw of all documents. Display on/off is not kept here: it is read
 * from and written to a native per-document suppression flag, which PanelClosing clears after
 * removing the analysis from every object.
 */
using System;
using System.Globalization;
using System.Text.RegularExpressions;
using Eto.Forms;
using Rhino;
using Rhino.Display;
using Rhino.DocObjects;
using Rhino.Geometry;
using Rhino.Runtime;
using Rhino.UI;
using Rhino.UI.Controls;
using static Rhino.UI.Localization;
using System.Runtime.InteropServices;
using Rhino.ApplicationSettings;

namespace Commands.UI.CurvatureColorAnalysis
{
  /// <summary>
  /// Panel that provides UI for the curvature color analysis display mode.
  /// </summary>
  [Guid("948D3151-91AA-4959-AD67-BD49FBB24879")]
  [RhinoPanelStyle(PanelStyles.Seamless)]
  public class CurvatureColorAnalysisPanel : AnalysisDisplayPanel, IHelp
  {
    /// <summary>
    /// Placeholder with DocumentSerialNumber 0; PanelShown swaps in the instance cached on the
    /// document and makes it the DataContext, so the bindings below stay idle until a document is
    /// shown.
    /// </summary>
    CurvatureColorAnalysisViewModel ViewModel = new CurvatureColorAnalysisViewModel();

    public CurvatureColorAnalysisPanel(RhinoDoc doc) : base(VisualAnalysisMode.RhinoCurvatureColorAnalyisModeId)
    {
      // Only controls and bindings are built here; the bindings resolve against whatever
      // DataContext PanelShown assigns later.
      CreateUI();
    }

    void CreateUI()
    {
      var btnHelp = new ImageButton(Rhino.Resources.ResourceIds.Svg_namedItemHelpSvg, LocalizeString("Help", 2994));
      btnHelp.Click += (_, _) => CallForHelp();

      var buttonAdd = new ImageButton(Rhino.Resources.ResourceIds.PlusCircleSvg, LocalizeString("Add Objects", 2995));
      buttonAdd.Click += (_, _) =>
      {
        // Display is unsuppressed only when OnAddRemoveObjects returns true, so newly added
        // objects show up even if the switch was off. Removing objects leaves the switch as it is.
        if (OnAddRemoveObjects(true))
          ViewModel.ConduitVisible = true;
      };

      var buttonRemove = new ImageButton(Rhino.Resources.ResourceIds.RemoveObjectsSvg, LocalizeString("Remove Objects", 2997));
      buttonRemove.Click += (_, _) => OnAddRemoveObjects(false);

      var buttonRemoveAll = new ImageButton(Rhino.Resources.ResourceIds.Svg_namedItemDeleteHotSvg, Rhino.Resources.ResourceIds.Svg_namedItemDeleteGraySvg, LocalizeString("Remove All Objects", 4151));
      // The document is looked up from the current view model's serial number at click time, so it
      // follows whichever document PanelShown last bound.
      buttonRemoveAll.Click += (_, _) => RemoveAllObjects(RhinoDoc.FromRuntimeSerialNumber(ViewModel.DocumentSerialNumber));

      var buttonAdjustMesh = new ImageButton(Rhino.Resources.ResourceIds.Svg_MeshFromSurfacePolysurfaceSvg, LocalizeString("Adjust Mesh", 3000));
      buttonAdjustMesh.Click += (_, _) => ViewModel?.AdjustMesh();

      var topRowButtonLayout = new TopRowButtonLayout
      {
        ItemPadding = 0,
        Items = { buttonAdd, buttonRemove, buttonRemoveAll, buttonAdjustMesh, btnHelp }
      };

      var toggleSwitch = new ToggleSwitch
      {
        ToolTip = LocalizeString("Toggle Curvature Analysis Display", 4152),
      };
      // IsOn follows ConduitVisible, which reads and writes the native suppression flag rather
      // than a stored field.
      toggleSwitch.BindDataContext(c => c.IsOn, (CurvatureColorAnalysisViewModel m) => m.ConduitVisible);

      StackLayout toolbarContent = new StackLayout
      {
        Orientation = Orientation.Horizontal,
        Padding = new Eto.Drawing.Padding(5, 5, 10, 5),
        Spacing = 4,
        VerticalContentAlignment = Eto.Forms.VerticalAlignment.Top,
        Items =
        {
          new StackLayoutItem(topRowButtonLayout, true),
          new TableLayout
          {
            Padding = new Eto.Drawing.Padding(0, 5, 0, 0),
            Rows =
            {
              null, // On/Off toggle gets centered.
              new TableRow(new TableCell(toggleSwitch, false)),
              null,
            }
          }
        }
      };

      // Item order is the style index: 0 Gaussian, 1 Mean, 2 Min Radius, 3 Max Radius. This
      // matches the cases in the view model's Max, Min and Mid switches.
      var styleDropDown = new DropDown
      {
        Items =
        {
          new ListItem { Text = LocalizeString("Gaussian", 3001), },
          new ListItem { Text = LocalizeString("Mean", 3002), },
          new ListItem { Text = LocalizeString("Min Radius", 3004), },
          new ListItem { Text = LocalizeString("Max Radius", 3005), },
        }
      };
      // Two-way, so selecting an item sets CurvatureStyle, which stores the style and refreshes
      // the three range fields.
      styleDropDown.SelectedIndexBinding.BindDataContext((CurvatureColorAnalysisViewModel m) => m.CurvatureStyle, DualBindingMode.TwoWay);

      var maxTextBox = new TextBox();
      // Each keystroke is filtered by NumberTextBox_TextChanging before the binding passes the
      // text to the Max setter, which still ignores text that double.Parse rejects.
      maxTextBox.BindDataContext(c => c.Text, (CurvatureColorAnalysisViewModel m) => m.Max);
      maxTextBox.TextChanging += NumberTextBox_TextChanging;

      var minTextBox = new TextBox();
      minTextBox.BindDataContext(c => c.Text, (CurvatureColorAnalysisViewModel m) => m.Min);
      minTextBox.TextChanging += NumberTextBox_TextChanging;

      var midLabel = new Label
      {
        TextAlignment = TextAlignment.Left,
      };
      // Mid has no setter, so the label only displays the midpoint of the active range.
      midLabel.BindDataContext(c => c.Text, (CurvatureColorAnalysisViewModel m) => m.Mid);

      // Rows run max, mid, min from top to bottom and sit beside the gradient image in the same
      // table row; the vertical spacing differs on macOS.
      var rangeTableLayout = new TableLayout
      {
        Padding = new Eto.Drawing.Padding(0, 8),
        Spacing = HostUtils.RunningOnOSX ? new Eto.Drawing.Size(0, 25) : new Eto.Drawing.Size(0, 19),

        Rows =
        {
          new TableRow(maxTextBox, null),
          new TableRow(midLabel, null),
          new TableRow(minTextBox, null),
        }
      };

      var buttonAutoRange = new Button { Text = LocalizeString("Auto Range", 3007) };
      buttonAutoRange.Click += (_, _) => ViewModel.AutoRange();

      var buttonMaxRange = new Button { Text = LocalizeString("Max Range", 3008) };
      buttonMaxRange.Click += (_, _) => ViewModel.MaxRange();

      var gradientImageView = new ImageView
      {
        Image = Rhino.Resources.Assets.Rhino.Eto.Bitmaps.TryGet(Rhino.Resources.ResourceIds.ThicknessColorGradient2Png),
        Size = new Eto.Drawing.Size(20, 50)
      };

      var onOffPanelTableLayout = new RhinoPanelTableLayout
      {
        Padding = new Eto.Drawing.Padding(10, 0, 10, 10),
        Rows =
        {
          new TableLayout
          {
            Spacing = new Eto.Drawing.Size(5, 0),
            Rows =
            {
              new TableRow(
                new TableCell(new Label { Text = LocalizeString("Style", 3006) }),
                styleDropDown
              ),
            }
          },
          new TableLayout
          {
            Rows =
            {
              new TableLayout
              {
                Spacing = new Eto.Drawing.Size(5, 0),
                Rows =
                {
                  new TableRow(gradientImageView, rangeTableLayout)
                }
              },
              new TableLayout
              {
                Spacing = new Eto.Drawing.Size(5, 5),
                Rows =
                {
                  new Panel { Height = HostUtils.RunningOnOSX ? 20 : 22, Content = buttonAutoRange },
                  new Panel { Height = HostUtils.RunningOnOSX ? 20 : 22, Content = buttonMaxRange }
                }
              }
            }
          }
        }
      };

      var showWiresCheckbox = new CheckBox { Text = LocalizeString("Show wires", 3009) };
      showWiresCheckbox.BindDataContext(c => c.Checked, (CurvatureColorAnalysisViewModel m) => m.ShowIsoCurves);

      onOffPanelTableLayout.Rows.Add(showWiresCheckbox);

      onOffPanelTableLayout.Rows.Add(null); // Keeps the panel tops snug on OSX.

      var contentTableLayout = new TableLayout
      {
        Spacing = RhinoLayout.Spacing(RhinoLayout.SpacingType.ControlGroup),
        Rows =
        {
          onOffPanelTableLayout,
          null // Keeps the panel tops snug if there is extra height.
        }
      };

      Content = CreateToolbarContent(toolbarContent, contentTableLayout);
    }

    /// <summary>
    /// Cancels any edit whose resulting text is not a number, possibly unfinished. Every part of
    /// the pattern is optional, so "", "-", "." and "1e" pass and the user can type step by step.
    /// "1.5e-3" passes, while "1.2.3" or "abc" is rejected.
    /// </summary>
    static void NumberTextBox_TextChanging(object sender, TextChangingEventArgs e)
    {
      if (!Regex.IsMatch(e.NewText, "^[+-]?(\\d*\\.?\\d*|\\.\\d*)([eE][+-]?\\d*)?$"))
        e.Cancel = true;
    }

    /// <summary>
    /// Reads the Guid attribute on this class, so the id changes only if that attribute does.
    /// </summary>
    public static Guid PanelId => typeof(CurvatureColorAnalysisPanel).GUID;

    public string HelpUrl => "commands/curvatureanalysis.htm";

    void CallForHelp() => RhinoHelp.Show(HelpUrl);

    /// <summary>
    /// A serial number of 0 leaves the current view model and DataContext in place. Otherwise the
    /// document's cached view model is bound and re-announces ConduitVisible, so the switch shows
    /// that document's current suppression state.
    /// </summary>
    public override void PanelShown(uint documentSerialNumber, ShowPanelReason reason)
    {
      if (documentSerialNumber > 0)
      {
        ViewModel = CurvatureColorAnalysisViewModel.FromDoc(RhinoDoc.FromRuntimeSerialNumber(documentSerialNumber));
        DataContext = ViewModel;
        ViewModel.SyncConduitVisibleFromState();
      }
      // Paired with the removal in PanelHidden, so the handler is attached only between show and
      // hide.
      RhinoDoc.DocumentPropertiesChanged += RhinoDoc_DocumentPropertiesChanged;
      base.PanelShown(documentSerialNumber, reason);
    }

    protected override void SyncDisplayToggle() => ViewModel?.SyncConduitVisibleFromState();

    public override void PanelClosing(uint documentSerialNumber, bool onCloseDocument)
    {
      // The base call runs first. Cleanup then needs a live document and stops if the serial
      // number no longer resolves.
      base.PanelClosing(documentSerialNumber, onCloseDocument);

      var doc = RhinoDoc.FromRuntimeSerialNumber(documentSerialNumber);
      if (doc is null)
        return;

      // Leave no partial-display state behind. A missing doc means close-document already
      // discarded it, so there is nothing to clean up.
      RemoveAllObjects(doc);
      // With suppression cleared, the display starts switched on the next time this document is
      // shown.
      UnsafeNativeMethods.CRhinoVisualAnalysisMode_SetCurvatureDisplaySuppressed(documentSerialNumber, false);
      doc.Views.Redraw();
    }

    /// <summary>
    /// Turns this analysis mode off on every object that has it, including locked and hidden ones,
    /// so objects the user cannot select also lose the display. Redraw is disabled during the loop
    /// so the views repaint once at the end instead of once per object. A null doc or a missing
    /// mode returns without change.
    /// </summary>
    static void RemoveAllObjects(RhinoDoc doc)
    {
      if (doc is null)
        return;
      VisualAnalysisMode mode = VisualAnalysisMode.Find(VisualAnalysisMode.RhinoCurvatureColorAnalyisModeId);
      if (mode is null)
        return;
      var settings = new ObjectEnumeratorSettings { NormalObjects = true, LockedObjects = true, HiddenObjects = true };
      doc.Views.RedrawEnabled = false;
      foreach (var obj in doc.Objects.GetObjectList(settings))
      {
        if (obj.InVisualAnalysisMode(mode))
          obj.EnableVisualAnalysisMode(mode, false);
      }
      doc.Views.RedrawEnabled = true;
      doc.Views.Redraw();
    }

    public override void PanelHidden(uint documentSerialNumber, ShowPanelReason reason)
    {
      RhinoDoc.DocumentPropertiesChanged -= RhinoDoc_DocumentPropertiesChanged;
      base.PanelHidden(documentSerialNumber, reason);
    }

    void RhinoDoc_DocumentPropertiesChanged(object sender, DocumentEventArgs e)
    {
      _ = RhinoApp.IsOnMainThread;
    }
  }

  public class CurvatureColorAnalysisViewModel : ViewModel
  {
    /// <summary>
    /// Gives one view model per document: RuntimeData returns the value stored under this type and
    /// runs the factory only when none exists yet. A null doc yields null.
    /// </summary>
    public static CurvatureColorAnalysisViewModel FromDoc(RhinoDoc doc)
    {
      return doc?.RuntimeData.GetValue(typeof(CurvatureColorAnalysisViewModel), (RhinoDoc rhinoDoc) => new CurvatureColorAnalysisViewModel(rhinoDoc)) as CurvatureColorAnalysisViewModel;
    }

    /// <summary>
    /// Loads ranges, style and the wire option from the static settings, then redraws so every
    /// document reflects them.
    /// </summary>
    private CurvatureColorAnalysisViewModel(RhinoDoc doc)
    {
      DocumentSerialNumber = doc.RuntimeSerialNumber;
      Update();
      AnalysisDisplayPanel.RedrawAllDocuments();
    }

    public CurvatureColorAnalysisViewModel()
    {
    }

    /// <summary>
    /// Ranges and style go through their setters, so only values that differ from the current ones
    /// raise notifications, write settings back and redraw. ApplicationSettings is static, so this
    /// also picks up values written by another document's view model.
    /// </summary>
    public void Update()
    {
      GaussRange = ApplicationSettings.CurvatureAnalysisSettings.GaussRange;
      MeanRange = ApplicationSettings.CurvatureAnalysisSettings.MeanRange;
      MinRadiusRange = ApplicationSettings.CurvatureAnalysisSettings.MinRadiusRange;
      MaxRadiusRange = ApplicationSettings.CurvatureAnalysisSettings.MaxRadiusRange;
      CurvatureStyle = (int)ApplicationSettings.CurvatureAnalysisSettings.Style;
      m_ShowIsoCurves = ApplicationSettings.CurvatureAnalysisSettings.ShowIsoCurves;
    }

    public uint DocumentSerialNumber { get; }
    int m_CurvatureStyle;
    public int CurvatureStyle
    {
      get { return m_CurvatureStyle; }
      set
      {
        if (SetProperty(value, ref m_CurvatureStyle))
        {
          // The drop-down index is cast directly to the settings style, so reordering the
          // drop-down items changes which style gets stored.
          ApplicationSettings.CurvatureAnalysisSettings.Style = (ApplicationSettings.CurvatureAnalysisSettings.CurvatureStyle)m_CurvatureStyle;
          // Max, Mid and Min all show whichever range the style selects, so switching style must
          // refresh all three fields.
          RaisePropertyChanged(nameof(Max));
          RaisePropertyChanged(nameof(Mid));
          RaisePropertyChanged(nameof(Min));
          AnalysisDisplayPanel.RedrawAllDocuments();
        }
      }
    }

    Interval m_GaussRange;
    public Interval GaussRange
    {
      get { return m_GaussRange; }
      set
      {
        // The same pattern holds for all four ranges: write to settings, refresh the three
        // displayed strings because any of them may show this range, and redraw all documents. A
        // value equal to the current one does nothing.
        if (SetProperty(value, ref m_GaussRange))
        {
          ApplicationSettings.CurvatureAnalysisSettings.GaussRange = m_GaussRange;
          RaisePropertyChanged(nameof(Max));
          RaisePropertyChanged(nameof(Mid));
          RaisePropertyChanged(nameof(Min));
          AnalysisDisplayPanel.RedrawAllDocuments();
        }
      }
    }

    Interval m_MeanRange;
    public Interval MeanRange
    {
      get { return m_MeanRange; }
      set
      {
        if (SetProperty(value, ref m_MeanRange))
        {
          ApplicationSettings.CurvatureAnalysisSettings.MeanRange = m_MeanRange;
          RaisePropertyChanged(nameof(Max));
          RaisePropertyChanged(nameof(Mid));
          RaisePropertyChanged(nameof(Min));
          AnalysisDisplayPanel.RedrawAllDocuments();
        }
      }
    }

    Interval m_MinRadiusRange;
    public Interval MinRadiusRange
    {
      get { return m_MinRadiusRange; }
      set
      {
        if (SetProperty(value, ref m_MinRadiusRange))
        {
          ApplicationSettings.CurvatureAnalysisSettings.MinRadiusRange = m_MinRadiusRange;
          RaisePropertyChanged(nameof(Max));
          RaisePropertyChanged(nameof(Mid));
          RaisePropertyChanged(nameof(Min));
          AnalysisDisplayPanel.RedrawAllDocuments();
        }
      }
    }

    Interval m_MaxRadiusRange;
    public Interval MaxRadiusRange
    {
      get { return m_MaxRadiusRange; }
      set
      {
        if (SetProperty(value, ref m_MaxRadiusRange))
        {
          ApplicationSettings.CurvatureAnalysisSettings.MaxRadiusRange = m_MaxRadiusRange;
          RaisePropertyChanged(nameof(Max));
          RaisePropertyChanged(nameof(Mid));
          RaisePropertyChanged(nameof(Min));
          AnalysisDisplayPanel.RedrawAllDocuments();
        }
      }
    }

    public string Max
    {
      get
      {
        // Styles outside 0..3 fall back to the Gaussian range. G9 with invariant culture gives at
        // most nine significant digits and a '.' decimal point, which both the text-box filter and
        // the invariant parse in the setter accept.
        switch (m_CurvatureStyle)
        {
          case 0:
            return m_GaussRange.T1.ToString("G9", CultureInfo.InvariantCulture);
          case 1:
            return m_MeanRange.T1.ToString("G9", CultureInfo.InvariantCulture);
          case 2:
            return m_MinRadiusRange.T1.ToString("G9", CultureInfo.InvariantCulture);
          case 3:
            return m_MaxRadiusRange.T1.ToString("G9", CultureInfo.InvariantCulture);
        }
        return m_GaussRange.T1.ToString("G9", CultureInfo.InvariantCulture);
      }
      set
      {
        // Text that does not parse, such as "", "-" or "1e" while still being typed, returns here
        // and leaves the range unchanged.
        double d = 0;
        try { d = double.Parse(value, CultureInfo.InvariantCulture); }
        catch { return; };

        // Only the upper end of the active range is replaced. Example: style 1 with MeanRange [-2,
        // 5] and text "10" gives MeanRange [-2, 10], which writes settings and makes Mid read "4".
        // SetProperty on the local copy skips the assignment when the value is unchanged, and
        // styles outside 0..3 change nothing.
        switch (m_CurvatureStyle)
        {
          case 0:
            {
              double gaussRange1 = m_GaussRange.T1;
              if (SetProperty(d, ref gaussRange1, "Max"))
                GaussRange = new Interval(m_GaussRange.T0, gaussRange1);
            }
            break;
          case 1:
            {
              double meanRange1 = m_MeanRange.T1;
              if (SetProperty(d, ref meanRange1, "Max"))
                MeanRange = new Interval(m_MeanRange.T0, meanRange1);
            }
            break;
          case 2:
            {
              double minRadiusRange1 = m_MinRadiusRange.T1;
              if (SetProperty(d, ref minRadiusRange1, "Max"))
                MinRadiusRange = new Interval(m_MinRadiusRange.T0, minRadiusRange1);
            }
            break;
          case 3:
            {
              double maxRadiusRange1 = m_MaxRadiusRange.T1;
              if (SetProperty(d, ref maxRadiusRange1, "Max"))
                MaxRadiusRange = new Interval(m_MaxRadiusRange.T0, maxRadiusRange1);
            }
            break;
        }
      }
    }

    public string Min
    {
      get
      {
        switch (m_CurvatureStyle)
        {
          case 0:
            return m_GaussRange.T0.ToString("G9", CultureInfo.InvariantCulture);
          case 1:
            return m_MeanRange.T0.ToString("G9", CultureInfo.InvariantCulture);
          case 2:
            return m_MinRadiusRange.T0.ToString("G9", CultureInfo.InvariantCulture);
          case 3:
            return m_MaxRadiusRange.T0.ToString("G9", CultureInfo.InvariantCulture);
        }
        return m_GaussRange.T0.ToString("G9", CultureInfo.InvariantCulture);
      }
      set
      {
        double d = 0;
        try { d = double.Parse(value, CultureInfo.InvariantCulture); }
        catch { return; };

        // This mirrors Max but replaces only the lower end. Example: style 2 with MinRadiusRange
        // [0, 10] and text "4" gives [4, 10] and Mid "7". This setter does not reorder the ends,
        // so a Min above Max is stored as given.
        switch (m_CurvatureStyle)
        {
          case 0:
            {
              double gaussRange0 = m_GaussRange.T0;
              if (SetProperty(d, ref gaussRange0, "Min"))
                GaussRange = new Interval(gaussRange0, m_GaussRange.T1);
            }
            break;
          case 1:
            {
              double meanRange0 = m_MeanRange.T0;
              if (SetProperty(d, ref meanRange0, "Min"))
                MeanRange = new Interval(meanRange0, m_MeanRange.T1);
            }
            break;
          case 2:
            {
              double minRadiusRange0 = m_MinRadiusRange.T0;
              if (SetProperty(d, ref minRadiusRange0, "Min"))
                MinRadiusRange = new Interval(minRadiusRange0, m_MinRadiusRange.T1);
            }
            break;
          case 3:
            {
              double maxRadiusRange0 = m_MaxRadiusRange.T0;
              if (SetProperty(d, ref maxRadiusRange0, "Min"))
                MaxRadiusRange = new Interval(maxRadiusRange0, m_MaxRadiusRange.T1);
            }
            break;
        }
      }
    }

    public string Mid
    {
      get
      {
        // Midpoint of the active range, for example [0, 10] gives "5". Unknown styles again use
        // the Gaussian range.
        switch (m_CurvatureStyle)
        {
          case 0:
            return m_GaussRange.Mid.ToString("G9", CultureInfo.InvariantCulture);
          case 1:
            return m_MeanRange.Mid.ToString("G9", CultureInfo.InvariantCulture);
          case 2:
            return m_MinRadiusRange.Mid.ToString("G9", CultureInfo.InvariantCulture);
          case 3:
            return m_MaxRadiusRange.Mid.ToString("G9", CultureInfo.InvariantCulture);
        }
        return m_GaussRange.Mid.ToString("G9", CultureInfo.InvariantCulture);
      }
    }

    bool m_ShowIsoCurves;
    public bool ShowIsoCurves
    {
      get { return m_ShowIsoCurves; }
      set
      {
        // Writes the wire option to settings and redraws all documents so isocurve display follows
        // the checkbox.
        if (SetProperty(value, ref m_ShowIsoCurves))
        {
          ApplicationSettings.CurvatureAnalysisSettings.ShowIsoCurves = m_ShowIsoCurves;
          RaisePropertyChanged(nameof(ShowIsoCurves));
          AnalysisDisplayPanel.RedrawAllDocuments();
        }
      }
    }

    // Mirrors the queried document state. External changes refresh it via
    // SyncConduitVisibleFromState.
    public bool ConduitVisible
    {
      get => !UnsafeNativeMethods.CRhinoVisualAnalysisMode_GetCurvatureDisplaySuppressed(DocumentSerialNumber);
      set
      {
        // Comparing against the native flag first skips the native call and the notification when
        // a binding pushes back the value it just read.
        if (value == ConduitVisible)
          return;
        UnsafeNativeMethods.CRhinoVisualAnalysisMode_SetCurvatureDisplaySuppressed(DocumentSerialNumber, !value);
        RaisePropertyChanged(nameof(ConduitVisible));
      }
    }

    /// <summary>
    /// No value is set here. Raising the notification makes the bound switch call the getter again,
    /// which queries the native flag afresh.
    /// </summary>
    public void SyncConduitVisibleFromState() => RaisePropertyChanged(nameof(ConduitVisible));

    public void AdjustMesh()
    {
      var doc = RhinoDoc.FromRuntimeSerialNumber(DocumentSerialNumber);
      // Does nothing when the serial number no longer resolves to a document.
      if (doc != null)
      {
        var modeId = VisualAnalysisMode.RhinoCurvatureColorAnalyisModeId;
        VisualAnalysisMode.AdjustAnalysisMeshes(doc, modeId);
      }
    }

    public void AutoRange()
    {
      // Update re-reads the static settings afterwards, so the text fields show any range the call
      // changed. The redraw follows even if Update changed nothing.
      VisualAnalysisMode.CurvatureColorAutoRange();
      Update();
      AnalysisDisplayPanel.RedrawAllDocuments();
    }

    public void MaxRange()
    {
      // Same sequence as AutoRange, using the max-range call.
      VisualAnalysisMode.CurvatureColorMaxRange();
      Update();
      AnalysisDisplayPanel.RedrawAllDocuments();
    }
  }
}
