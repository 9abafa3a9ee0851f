/*
 * Hosts the zebra stripe analysis panel. The UseIsoDrawEffectSettings flag picks one of two
 * layouts: a legacy options list bound to ZebraAnalysisViewModel, or a toolbar-and-sliders layout
 * bound to Zebra2AnalysisViewModel. The chosen view model becomes the DataContext, and
 * CreateUI(RhinoDoc) rebuilds content only when the context type or document changes. In the newer
 * layout, slider handlers write into the view model and its PropertyChanged handler writes values
 * back onto sliders and swatches. Per-mode settings are saved as JSON under the ZebraAnalysis
 * application settings when the mode drop-down leaves a mode, and loaded when a mode is selected.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using Eto.Drawing;
using Eto.Forms;
using Newtonsoft.Json;
using Rhino;
using Rhino.Display;
using Rhino.DocObjects;
using Rhino.Geometry;
using Rhino.Input;
using Rhino.Input.Custom;
using Rhino.Resources;
using Rhino.Runtime;
using Rhino.UI;
using Rhino.UI.Controls;
using Rhino.UI.Internal.TabPanels.Controls;
using Button = Eto.Forms.Button;
using Label = Eto.Forms.Label;
using Slider = Rhino.UI.Controls.Slider;

namespace Commands.UI.ZebraAnalysis
{
  [System.Runtime.InteropServices.Guid("36EF80FE-7D51-41EE-8044-F17B107309CB")]
  [RhinoPanelStyle(PanelStyles.ShowTitleBar)]
  public class ZebraAnalysisPanel : AnalysisDisplayPanel, IHelp
  {
    /// <summary>
    /// Set in PanelShown and cleared in PanelHidden, so UpdateVisiblePanel only rebuilds a panel
    /// that is showing. Being static, it tracks only the most recently shown instance.
    /// </summary>
    static ZebraAnalysisPanel _visiblePanel;
    /// <summary>
    /// Shared by all panel instances, so stored profiles or factory defaults are applied once per
    /// session, on the first newer-style UI build. Later builds keep the view model's current
    /// values.
    /// </summary>
    static bool s_sessionProfileApplied;
    /// <summary>
    /// Saved settings for each canned mode, keyed by mode name. LoadProfiles fills it, SaveSettings
    /// writes it and SessionRestoreDefaults clears it. It stays null until the first newer-style
    /// build calls LoadProfiles.
    /// </summary>
    Dictionary<string, ZebraModeProfile> _profiles;

    // Refreshes the visible reflection panel UI when an external action (the
    // Zebra command) changes the zebra mode by switching the document's view
    // mode. No-op when the reflection panel is not showing.
    public static void UpdateVisiblePanel(RhinoDoc doc)
    {
      _visiblePanel?.CreateUI(doc);
    }

    /// <summary>
    /// Reads the Guid attribute on this class, so callers get the same id as the attribute above
    /// without repeating the literal.
    /// </summary>
    public static Guid PanelId => typeof(ZebraAnalysisPanel).GUID;

    /// <summary>
    /// Passes the zebra visual analysis mode id to the base panel and builds the UI at once. A null
    /// document leaves the panel without content until PanelShown supplies one.
    /// </summary>
    public ZebraAnalysisPanel(RhinoDoc doc) : base(VisualAnalysisMode.RhinoZebraStripeAnalysisModeId)
    {
      CreateUI(doc);
    }

    public override void PanelShown(uint documentSerialNumber, ShowPanelReason reason)
    {
      // The panel receives only a serial number, and FromRuntimeSerialNumber maps it back to a
      // document. If that returns null, CreateUI returns without changes.
      var doc = RhinoDoc.FromRuntimeSerialNumber(documentSerialNumber);
      CreateUI(doc);
      (DataContext as Zebra2AnalysisViewModel)?.SyncConduitVisibleFromState();
      // Recorded before the base call, so UpdateVisiblePanel can reach this instance while it is
      // shown.
      _visiblePanel = this;
      base.PanelShown(documentSerialNumber, reason);
    }

    /// <summary>
    /// Only the newer view model has a conduit flag to sync. Under the legacy view model the cast
    /// gives null and nothing happens.
    /// </summary>
    protected override void SyncDisplayToggle()
    {
      (DataContext as Zebra2AnalysisViewModel)?.SyncConduitVisibleFromState();
    }

    public override void PanelHidden(uint documentSerialNumber, ShowPanelReason reason)
    {
      // Clearing the static reference stops UpdateVisiblePanel from rebuilding a hidden panel.
      _visiblePanel = null;
      base.PanelHidden(documentSerialNumber, reason);
    }

    public override void PanelClosing(uint documentSerialNumber, bool onCloseDocument)
    {
      // After the base close handling, zebra analysis is switched off on the document's objects
      // and the display suppression flag is cleared, followed by one redraw. A document that no
      // longer resolves is skipped.
      base.PanelClosing(documentSerialNumber, onCloseDocument);

      var doc = RhinoDoc.FromRuntimeSerialNumber(documentSerialNumber);
      if (doc == null)
        return;

      RemoveAllObjects(doc);
      // Passing false clears the zebra display suppressed state held natively for this document
      // serial number, so it does not carry past the panel's close.
      UnsafeNativeMethods.CRhinoVisualAnalysisMode_SetZebraDisplaySuppressed(documentSerialNumber, false);
      doc.Views.Redraw();
    }

    /// <summary>
    /// Relative help topic path, exposed through IHelp and passed to RhinoHelp.Show by both
    /// layouts' help buttons.
    /// </summary>
    public string HelpUrl => "commands/Zebra.htm";

    void CallForHelp()
    {
      RhinoHelp.Show(HelpUrl);
    }

    /// <summary>
    /// Static so it can be called with a document found either by serial number or from the view
    /// model. It returns without touching anything when the document is null or no zebra analysis
    /// mode is found.
    /// </summary>
    static void RemoveAllObjects(RhinoDoc doc)
    {
      if (doc == null)
        return;

      var zebraGuid = VisualAnalysisMode.RhinoZebraStripeAnalysisModeId;
      var zebraMode = VisualAnalysisMode.Find(zebraGuid);
      if (zebraMode == null)
        return;

      // Enumerates locked and hidden objects as well as normal ones, so objects hidden or locked
      // after zebra was enabled on them are also cleared.
      var enumSettings = new ObjectEnumeratorSettings
      {
        NormalObjects = true,
        LockedObjects = true,
        HiddenObjects = true
      };

      // Redraw stays off while each object is toggled, so the views redraw once at the end rather
      // than once per object.
      doc.Views.RedrawEnabled = false;
      foreach (var rhObj in doc.Objects.GetObjectList(enumSettings))
      {
        // Only objects currently in zebra mode are switched off. Other analysis modes on an object
        // are left as they are.
        if (rhObj.InVisualAnalysisMode(zebraMode))
          rhObj.EnableVisualAnalysisMode(zebraMode, false);
      }
      doc.Views.RedrawEnabled = true;
      doc.Views.Redraw();
    }

    /// <summary>
    /// Picks the view model by the UseIsoDrawEffectSettings flag and rebuilds content only when
    /// needed. Repeated calls from PanelShown or UpdateVisiblePanel therefore keep the existing
    /// controls and bindings. Returns early on a null document.
    /// </summary>
    void CreateUI(RhinoDoc doc)
    {
      if (doc == null)
        return;

      // Switch between old and new zebra mode settings based on UseIsoDrawEffectSettings.
      if (ApplicationSettings.ZebraAnalysisSettings.UseIsoDrawEffectSettings)
      {
        // The newer view model is replaced when the DataContext is a different type or belongs to
        // another document, for example when the panel is shown for a second open document.
        if (!(DataContext is Zebra2AnalysisViewModel vm) || vm.Document != doc)
        {
          // Reuses a view model already attached to the document if FromDoc finds one, otherwise
          // creates one. DataContext is set before the layout is built, so the BindDataContext
          // bindings resolve against it.
          var newVm = Zebra2AnalysisViewModel.FromDoc(doc) ?? new Zebra2AnalysisViewModel(doc);
          DataContext = newVm;
          CreateUI(newVm);
        }
      }
      else
      {
        // This branch checks only the type, not the document. Switching documents therefore keeps
        // the existing legacy view model.
        if (!(DataContext is ZebraAnalysisViewModel))
        {
          var old = ZebraAnalysisViewModel.FromDoc(doc) ?? new ZebraAnalysisViewModel();
          DataContext = old;
          CreateUI(old);
        }
      }
    }

    /// <summary>
    /// Builds the legacy layout: an options list for stripe direction, size and color, a wires
    /// checkbox, and a column of action buttons. Everything sits in a borderless Scrollable.
    /// </summary>
    void CreateUI(ZebraAnalysisViewModel vm)
    {
      var medSize = RhinoLayout.Spacing(RhinoLayout.SpacingType.Medium);
      var optionsList = new OptionsList(false, 10, false);
      optionsList.AddSection("Stripe direction");

      var radioButtonList = new RadioButtonList
      {
        Orientation = Orientation.Vertical
      };
      radioButtonList.Items.Add(Localization.LocalizeString("Horizontal", 3204));
      radioButtonList.Items.Add(Localization.LocalizeString("Vertical", 3205));
      // The selected index is bound to VerticalStripes, so item order carries meaning: index 0 is
      // Horizontal and index 1 is Vertical.
      radioButtonList.SelectedIndexBinding.BindDataContext<ZebraAnalysisViewModel>(
        (m => m.VerticalStripes));
      optionsList.AddSectionItem(radioButtonList);
      optionsList.AddSection("Stripe size");

      var StripThicknessddl = new DropDown();
      StripThicknessddl.Items.Add(Localization.LocalizeString("Thickest", 3206));
      StripThicknessddl.Items.Add(Localization.LocalizeString("Thicker", 3207));
      StripThicknessddl.Items.Add(Localization.LocalizeString("Thick", 3208));
      StripThicknessddl.Items.Add(Localization.LocalizeString("Medium", 3209));
      StripThicknessddl.Items.Add(Localization.LocalizeString("Thin", 3210));
      StripThicknessddl.Items.Add(Localization.LocalizeString("Thinner", 3211));
      StripThicknessddl.Items.Add(Localization.LocalizeString("Thinnest", 3212));
      // The selected index, from 0 for Thickest to 6 for Thinnest, is bound to StripeThickness.
      // Reordering or inserting items changes what each stored value means.
      StripThicknessddl.SelectedIndexBinding.BindDataContext<ZebraAnalysisViewModel>(
        (m => m.StripeThickness));
      optionsList.AddSectionItem(StripThicknessddl);

      optionsList.AddSection("Stripe color");
      var colorDrawable = new ColorDrawable("StripeColor", 20, 30);
      optionsList.AddSectionItem(colorDrawable);

      optionsList.AddSectionItem(new LabelSeparator());
      var ShowIsoCurvesCheckbox = new CheckBox {Text = "Show edges and isocurves"};
      ShowIsoCurvesCheckbox.BindDataContext((CheckBox c) => c.Checked, (ZebraAnalysisViewModel m) => m.ShowIsoCurves);
      optionsList.AddSectionItem(ShowIsoCurvesCheckbox);

      var adjustMeshBtn = new Button { Text = Localization.LocalizeString("Adjust Mesh", 3213) };
      adjustMeshBtn.Click += (sender, args) =>
      {
        // Mesh adjustment is handed entirely to the view model.
        vm?.AdjustMesh();
      };

      var addObjBtn = new Button { Text = Localization.LocalizeString("Add Objects", 3214) };
      addObjBtn.Click += (sender, args) =>
        {
          // OnAddRemoveObjects belongs to the base panel: true adds objects and false removes
          // them. The legacy buttons ignore its bool result.
          OnAddRemoveObjects(true);
        };

      var removeObjBtn = new Button { Text = Localization.LocalizeString("Remove Objects", 3215) };
      removeObjBtn.Click += (sender, args) =>
        {
          OnAddRemoveObjects(false);
        };

      var removeAllObjBtn = new Button { Text = Localization.LocalizeString("Remove All Objects", 4253) };
      removeAllObjBtn.Click += (sender, args) =>
        {
          // The document is looked up from the serial number the view model holds, because the
          // legacy view model is built without a document.
          RemoveAllObjects(RhinoDoc.FromRuntimeSerialNumber(vm.DocumentSerialNumber));
        };

      var helpButton = new Button { Text = Localization.LocalizeString("Help", 3216) };
      if (HostUtils.RunningOnOSX)
        helpButton.Style = "mac-help";
      helpButton.Click += (sender, args) =>
        {
          CallForHelp();
        };

      // Help sits in a nested table with a null second cell, so it keeps its natural width instead
      // of stretching like the buttons above it.
      var buttonLayout = new TableLayout
      {
        Spacing = new Size(0, 4),
        Rows =
        {
          new TableRow(adjustMeshBtn),
          new TableRow(addObjBtn),
          new TableRow(removeObjBtn),
          new TableRow(removeAllObjBtn),
          new TableRow(
            new TableLayout
            {
              Rows =
              {
                new TableRow(helpButton, null)
              }
            }
          )
        }
      };

      // The trailing null row takes the leftover height, so the options and buttons stay at the
      // top. ScaleHeight false stops the options row from growing.
      var page = new TableLayout
      {
        Spacing = medSize,
        Rows =
        {
          new TableRow(new TableCell(optionsList, true)) {ScaleHeight = false},
          buttonLayout,
          null
        }
      };

      Content = new Scrollable
      {
        Border = BorderType.None,
        Content = page
      };
    }

    /// <summary>
    /// Reads the JSON dictionary of per-mode profiles from the ZebraAnalysis settings child. It
    /// returns true whenever a non-empty string was stored. _profiles ends up non-null in every
    /// case: a missing or empty string, or JSON that deserializes to null, gives an empty
    /// dictionary. Malformed JSON throws from DeserializeObject.
    /// </summary>
    bool LoadProfiles()
    {
      var loaded = false;
      var child = RhinoAppSettings.AddChild("ZebraAnalysis");
      var profiles = child.TryGetString("profiles", out var jsonProfiles);
      if (profiles && !string.IsNullOrEmpty(jsonProfiles))
      {
        _profiles = JsonConvert.DeserializeObject<Dictionary<string, ZebraModeProfile>>(jsonProfiles);
        loaded = true;
      }

      if (_profiles == null)
        _profiles = new Dictionary<string, ZebraModeProfile>();

      return loaded;
    }

    /// <summary>
    /// Builds the newer layout: a toolbar row of action buttons with a display toggle, then mode,
    /// direction, slider and color rows. Slider handlers push values into the view model, and its
    /// PropertyChanged handler pushes them back so both stay in step. The local functions at the
    /// end share the captured controls and vm. The first build in a session also applies stored
    /// profiles or factory defaults.
    /// </summary>
    void CreateUI(Zebra2AnalysisViewModel vm)
    {
      var mode = new DropDown();

      foreach (var cannedMode in vm.CannedModes)
        mode.Items.Add(cannedMode.Name);

      // Captured by the handler below and updated after each switch. This lets SaveSettings store
      // the outgoing mode's values under that mode's own name before SetCannedMode replaces them.
      var previousIndex = vm.SelectedModeIndex; // remember which mode was active before to save its profile
      mode.SelectedIndex = previousIndex;

      mode.SelectedIndexChanged += (s, e) =>
      {
        // Order matters: save the old mode, switch, then lay the new mode's profile over its
        // canned values. For example, going from index 0 to 2 saves the current values under mode
        // 0's name, applies mode 2's canned values, then overrides them with mode 2's profile if
        // one exists.
        SaveSettings(vm, previousIndex);

        var currentIndex = mode.SelectedIndex;

        vm.SetCannedMode(currentIndex);
        LoadSettings(vm);
        previousIndex = currentIndex;
      };

      // Frequency uses whole-number steps from 1 to 300. Its handler casts Value1 to int, which
      // drops any fraction.
      var frequency = new Slider(null, false)
      {
        Value1 = vm.Frequency,
        Decimals = 0
      };
      frequency.Increment = 0;
      frequency.SetMinMax(1, 300);
      frequency.ShowSettings = false;
      frequency.Value1 = vm.Frequency;
      frequency.NewUIStyle = true;
      frequency.PropertyChanged += (s, e) =>
      {
        if (s is Slider slider)
        {
          // Only Value1 changes that carry a value are forwarded; the slider's other property
          // notifications are ignored.
          if (slider.Value1.HasValue && e.PropertyName.Equals(nameof(slider.Value1)))
            vm.Frequency = (int)slider.Value1;
        }
      };

      // Stripe size is shown as a percentage: a view model value of 0.5 appears as 50, and the
      // handler further down divides by 100 to store it back.
      var stripesize = new Slider(null, true)
      {
        Value1 = vm.StripeSize * 100f
      };
      stripesize.ShowSettings = false;
      var rotationLabel = new Label { Text = Localization.LocalizeString("Rotation", 3217) };
      var rotation = new Slider(null, false)
      {
        Decimals = 0
      };
      rotation.Increment = 0;
      // Rotation spans -90 to 90 degrees and is cast to int when written to the view model.
      rotation.SetMinMax(-90, 90);
      rotation.Value1 = vm.RotationDegrees;
      rotation.ShowSettings = false;
      rotation.PropertyChanged += (s, e) =>
      {
        if (s is Slider slider)
        {
          if (slider.Value1.HasValue && e.PropertyName.Equals(nameof(slider.Value1)))
            vm.RotationDegrees = (int)slider.Value1;
        }
      };

      // Blur shows falloff times 100 over a 0 to 20 range, so the view model's falloff covers 0 to
      // 0.2. The default of 0.020 appears as 2.
      var falloff = new Slider(null, false)
      {
        Value1 = vm.Falloff * 100
      };
      falloff.PropertyChanged += (s, e) =>
      {
        if (s is Slider slider)
        {
          if (slider.Value1.HasValue && e.PropertyName.Equals(nameof(slider.Value1)))
            vm.Falloff = (double)(slider.Value1 / 100.0);
        }
      };
      falloff.SetMinMax(0, 20);
      falloff.Decimals = 0;
      falloff.Increment = 0;
      falloff.ShowSettings = false;
      falloff.Value1 = vm.Falloff * 100;

      // Swatch height is 14 on macOS and 18 elsewhere.
      var smallSize = HostUtils.RunningOnOSX ? 14 : 18;
      // Background swatch whose enabled state, together with its label's, is set by
      // UpdateColorGapEnabled.
      var colorGap = new ColorDrawable("ColorGap", 1, smallSize)
      {
        FullWidth = true,
        AllowAlpha = false
      };

      // Color0-6 swatch row contents are configured in UpdateColorRow based
      // on the selected mode (only Rainbow uses all 7).
      var color0 = new ColorDrawable("Color0", 1, smallSize) { FullWidth = true, AllowAlpha = false };
      var color1 = new ColorDrawable("Color1", 1, smallSize) { FullWidth = true, AllowAlpha = false };
      var color2 = new ColorDrawable("Color2", 1, smallSize) { FullWidth = true, AllowAlpha = false };
      var color3 = new ColorDrawable("Color3", 1, smallSize) { FullWidth = true, AllowAlpha = false };
      var color4 = new ColorDrawable("Color4", 1, smallSize) { FullWidth = true, AllowAlpha = false };
      var color5 = new ColorDrawable("Color5", 1, smallSize) { FullWidth = true, AllowAlpha = false };
      var color6 = new ColorDrawable("Color6", 1, smallSize) { FullWidth = true, AllowAlpha = false };
      var colorRow = new StackLayout { Orientation = Orientation.Horizontal };

      var helpBtn = new ImageButton(ResourceIds.Svg_namedItemHelpSvg, Localization.LocalizeString("Help", 3218));
      helpBtn.Click += (a, b) =>
      {
        CallForHelp();
      };

      var addObjectSelectionBtn = new ImageButton(ResourceIds.PlusCircleSvg, Localization.LocalizeString("Add Objects", 3219));
      addObjectSelectionBtn.Click += (a, b) =>
      {
        // The zebra display is switched on only when the base call reports that objects were
        // added.
        if (OnAddRemoveObjects(true))
          vm.ConduitVisible = true;
      };

      var removeObjectSelectionBtn = new ImageButton(ResourceIds.RemoveObjectsSvg, Localization.LocalizeString("Remove Objects", 3220));
      removeObjectSelectionBtn.Click += (a, b) =>
      {
        OnAddRemoveObjects(false);
      };

      var removeAllObjectsBtn = new ImageButton(ResourceIds.Svg_namedItemDeleteHotSvg, ResourceIds.Svg_namedItemDeleteGraySvg, Localization.LocalizeString("Remove All Objects", 4254));
      removeAllObjectsBtn.Click += (a, b) =>
      {
        // Unlike the legacy layout, the document comes straight from the view model.
        RemoveAllObjects(vm.Document);
      };

      var restoreDefaultsBtn = new ImageButton(ResourceIds.Svg_namedItemRestoreHotSvg, Localization.LocalizeString("Restore Defaults", 3221));
      restoreDefaultsBtn.Click += (a, b) =>
      {
        // Drops the saved profiles of every mode, not only the current one.
        SessionRestoreDefaults();
      };

      var adjustMeshBtn =
        new ImageButton(ResourceIds.Svg_MeshFromSurfacePolysurfaceSvg, Localization.LocalizeString("Adjust Mesh", 3222));
      adjustMeshBtn.Click += (a, b) =>
      {
        vm?.AdjustMesh();
      };

      var topRow = new TopRowButtonLayout();
      topRow.ItemPadding = 0;
      topRow.Items.Add(addObjectSelectionBtn);
      topRow.Items.Add(removeObjectSelectionBtn);
      topRow.Items.Add(removeAllObjectsBtn);
      topRow.Items.Add(adjustMeshBtn);
      topRow.Items.Add(restoreDefaultsBtn);
      topRow.Items.Add(helpBtn);

      // IsOn is bound to ConduitVisible, the same flag that SyncConduitVisibleFromState and the
      // Add Objects button set.
      var showDisplayToggle = new ToggleSwitch
      {
        ToolTip = Localization.LocalizeString("Toggle Zebra Analysis Display", 4154)
      };
      showDisplayToggle.BindDataContext(c => c.IsOn, (Zebra2AnalysisViewModel m) => m.ConduitVisible);

      var toolbarArea = new StackLayout
      {
        Orientation = Orientation.Horizontal,
        Padding = new Padding(5, 5, 10, 5),
        Spacing = 4,
        VerticalContentAlignment = VerticalAlignment.Top,
        Items =
        {
          new StackLayoutItem(topRow, true),
          new TableLayout
          {
            Padding = new Padding(0,5,0,0),
            Rows =
            {
              null as TableRow,
              new TableRow(new TableCell(showDisplayToggle, false)),
              null as TableRow
            }
          },
        }
      };

      var showIsoCurvesCheckbox = new CheckBox { Text = Localization.LocalizeString("Show wires", 3223) };
      showIsoCurvesCheckbox.CheckedBinding.BindDataContext((Zebra2AnalysisViewModel m) => m.ShowIsoCurves);

      var staticEnabled = new CheckBox { Text = Localization.LocalizeString("Static", 3224) };
      staticEnabled.CheckedBinding.BindDataContext((Zebra2AnalysisViewModel m) => m.UseStaticDirections);

      var mediumSize = HostUtils.RunningOnOSX ? 16 : 22;
      var directionButton = new Button { Text = Localization.LocalizeString("Set Direction...", 3187) };
      // The direction button and the X, Y and Z buttons are enabled only while Static is checked.
      // The axis buttons are also hidden when IsNotPointLight is false.
      directionButton.Bind(c => c.Enabled, vm, m => m.UseStaticDirections);
      directionButton.Click += (a, b) =>
      {
        SetZebraDirection(vm.Document, vm);
      };

      var xButton = new Button { Text = "X" };
      xButton.MinimumSize = new Size(10, mediumSize);
      xButton.Bind(c => c.Enabled, vm, m => m.UseStaticDirections);
      xButton.Bind(c => c.Visible, vm, m => m.IsNotPointLight);
      xButton.Click += (a, b) =>
      {
        // Each axis button sets a unit direction along its axis and resets rotation to 0.
        vm.Direction = new Vector3d(1, 0, 0);
        vm.RotationDegrees = 0;
      };

      var yButton = new Button { Text = "Y" };
      yButton.MinimumSize = new Size(10, mediumSize);
      yButton.Bind(c => c.Enabled, vm, m => m.UseStaticDirections);
      yButton.Bind(c => c.Visible, vm, m => m.IsNotPointLight);
      yButton.Click += (a, b) =>
      {
        vm.Direction = new Vector3d(0, 1, 0);
        vm.RotationDegrees = 0;
      };

      var zButton = new Button { Text = "Z" };
      zButton.MinimumSize = new Size(10, mediumSize);
      zButton.Bind(c => c.Enabled, vm, m => m.UseStaticDirections);
      zButton.Bind(c => c.Visible, vm, m => m.IsNotPointLight);
      zButton.Click += (a, b) =>
      {
        vm.Direction = new Vector3d(0, 0, 1);
        vm.RotationDegrees = 0;
      };

      var colorGapLabel = new Label { Text = Localization.LocalizeString("Background", 3227) };
      var blurLabel = new Label { Text = Localization.LocalizeString("Blur", 3228) };
      var colorRowLabel = new Label { Text = Localization.LocalizeString("Foreground", 3229) };
      // UpdateColorGapEnabled runs on every notification from the size slider, not only on Value1
      // changes.
      stripesize.PropertyChanged += (s, e) =>
      {
        if (s is Slider slider)
        {
          if (slider.Value1.HasValue && e.PropertyName.Equals(nameof(slider.Value1)))
            vm.StripeSize = slider.Value1.Value / 100.0;
        }
        UpdateColorGapEnabled();
      };

      // Map viewmodel property changes back onto sliders/color widget.
      vm.PropertyChanged += (s, e) =>
      {
        switch (e.PropertyName)
        {
          // When Static is on, the direction and point are taken from the active viewport's camera
          // up vector and camera location. With no active view, nothing is taken.
          case nameof(vm.UseStaticDirections):
            if (staticEnabled.Checked == true)
            {
              var view = vm.Document.Views.ActiveView;
              if (view == null)
                break;

              var location = view.ActiveViewport.CameraLocation;
              var up = view.ActiveViewport.CameraUp;
              vm.Direction = up;
              vm.Point = location;
            }
            break;
          case nameof(vm.StripeSize):
            // A StripeSize of 0.25 puts the slider at 25. UpdateColorGapEnabled then checks again
            // whether the stripe is solid.
            stripesize.Value1 = vm.StripeSize * 100;
            UpdateColorGapEnabled();
            break;
          case nameof(vm.Frequency):
            frequency.Value1 = vm.Frequency;
            break;
          case nameof(vm.RotationDegrees):
            rotation.Value1 = vm.RotationDegrees;
            break;
          case nameof(vm.ColorGap):
            colorGap.FillColor = vm.ColorGap;
            break;
          case nameof(vm.Falloff):
            falloff.Value1 = vm.Falloff * 100;
            break;
          case nameof(vm.Color0):
            color0.FillColor = vm.Color0;
            break;
          case nameof(vm.Color1):
            color1.FillColor = vm.Color1;
            break;
          case nameof(vm.Color2):
            color2.FillColor = vm.Color2;
            break;
          case nameof(vm.Color3):
            color3.FillColor = vm.Color3;
            break;
          case nameof(vm.Color4):
            color4.FillColor = vm.Color4;
            break;
          case nameof(vm.Color5):
            color5.FillColor = vm.Color5;
            break;
          case nameof(vm.Color6):
            color6.FillColor = vm.Color6;
            break;
          // A mode change reloads that mode's saved profile, rebuilds the swatch row, and enables
          // or disables rotation for the new mode.
          case nameof(vm.SelectedModeIndex):
            LoadSettings(vm);
            UpdateColorRow();
            UpdateRotationControlsVisibility();
            break;
          case nameof(vm.IsNotPointLight):
            // The button reads Set Direction... when IsNotPointLight is true and Set Position...
            // otherwise.
            directionButton.Text = vm.IsNotPointLight
              ? Localization.LocalizeString("Set Direction...", 3194)
              : Localization.LocalizeString("Set Position...", 3195);
            break;
        }
      };

      var displayModel = new TableLayout();
      displayModel.Rows.Add(new TableRow(
        new TableCell(xButton, true), new TableCell(yButton, true), new TableCell(zButton, true)
        ));
      // The axis button row is 4 units taller on macOS.
      displayModel.Height = HostUtils.RunningOnOSX ? mediumSize + 4 : mediumSize;
      displayModel.Spacing = RhinoLayout.Spacing(RhinoLayout.SpacingType.Small);

      // Row order sets the visual order. The trailing null row takes the spare height, so the
      // controls stay at the top.
      var myPageDisplay = new RhinoPanelTableLayout
      {
        Rows =
        {
          new TableRow(Localization.LocalizeString("Mode", 3232), new TableCell(mode, true)),
          new TableRow(new TableCell(staticEnabled, false), new TableCell(directionButton, true)),
          new TableRow(new TableCell(null, false), new TableCell(displayModel, true)),
          new TableRow(Localization.LocalizeString("Frequency", 3233), new TableCell(frequency, true)),
          new TableRow(rotationLabel, new TableCell(rotation, true)),
          new TableRow(Localization.LocalizeString("Size", 3234), new TableCell(stripesize, true)),
          new TableRow(blurLabel, new TableCell(falloff, true)),
          new TableRow(colorGapLabel, new TableCell(colorGap, true)),
          new TableRow(colorRowLabel, new TableCell(colorRow, true)),
          new TableRow(new TableCell(showIsoCurvesCheckbox), null),
          null
        },
        Padding = new Padding(10, 0, 10, 10)
      };
      var myPageSettings = new TableLayout
      {
        Spacing = RhinoLayout.Spacing(RhinoLayout.SpacingType.Medium),
        Rows =
        {
          new TableRow(myPageDisplay),
          new TableRow(
            new TableLayout
            {
              Padding = new Padding(10, 0, 10, 10),
              Spacing = RhinoLayout.Spacing(RhinoLayout.SpacingType.Medium),
              Rows =
              {
                new TableRow(new TableCell(showIsoCurvesCheckbox, false))
              }
            }
          ),
          null
        }
      };

      // CreateToolbarContent belongs to the base panel; it combines the toolbar strip with the
      // settings page.
      Content = CreateToolbarContent(toolbarArea, myPageSettings);

      // Init color swatch row for the current mode.
      UpdateColorRow();

      // LoadProfiles runs on every build, so _profiles is non-null before any mode switch saves
      // into it.
      var loaded = LoadProfiles();
      // Only the first build in the session applies anything. It loads the current mode's stored
      // profile if profiles were loaded; otherwise it applies factory defaults, which also clear
      // stored profiles. Later builds, for example for another document, leave the view model as
      // it is.
      if (!s_sessionProfileApplied)
      {
        s_sessionProfileApplied = true;
        if (loaded)
        {
          LoadSettings(vm);
          return;
        }
        SessionRestoreDefaults();
      }

      // Update the color swatch row to match the current mode: Rainbow shows
      // all 7 bands, other single-color modes show a single swatch.
      void UpdateColorRow()
      {
        var cannedModes = vm.CannedModes;
        // ElementAtOrDefault gives null for an out-of-range index. That counts as not Rainbow, so
        // a single swatch is shown.
        var currentMode = cannedModes.ElementAtOrDefault(vm.SelectedModeIndex);
        // Modes are matched by name, ignoring case. Any mode not named Rainbow gets one swatch.
        var isRainbow = currentMode != null
                        && string.Equals(currentMode.Name, "Rainbow", StringComparison.OrdinalIgnoreCase);

        // The row is cleared and refilled on each call, reusing the same swatch controls rather
        // than creating new ones.
        colorRow.Items.Clear();
        if (isRainbow)
        {
          color0.FillColor = vm.Color0;
          color1.FillColor = vm.Color1;
          color2.FillColor = vm.Color2;
          color3.FillColor = vm.Color3;
          color4.FillColor = vm.Color4;
          color5.FillColor = vm.Color5;
          color6.FillColor = vm.Color6;
          colorRow.Items.Add(new StackLayoutItem(color0, true));
          colorRow.Items.Add(new StackLayoutItem(color1, true));
          colorRow.Items.Add(new StackLayoutItem(color2, true));
          colorRow.Items.Add(new StackLayoutItem(color3, true));
          colorRow.Items.Add(new StackLayoutItem(color4, true));
          colorRow.Items.Add(new StackLayoutItem(color5, true));
          colorRow.Items.Add(new StackLayoutItem(color6, true));
        }
        else
        {
          // Single Color0 swatch.
          color0.FillColor = vm.Color0;
          colorRow.Items.Add(new StackLayoutItem(color0, true));
        }
      }

      // Copies the view model into a profile under the given mode's name, replacing any earlier
      // profile, then writes the whole dictionary as indented JSON to the ZebraAnalysis settings.
      // The vm parameter shadows the captured one. An index outside CannedModes throws.
      void SaveSettings(Zebra2AnalysisViewModel vm, int selectModeIndex)
      {
        var modeName = vm.CannedModes[selectModeIndex].Name;
        var profile = new ZebraModeProfile()
        {
          Frequency = vm.Frequency,
          StripeSize = vm.StripeSize,
          RotationDegrees = vm.RotationDegrees,
          ColorGap = vm.ColorGap,
          Color0 = vm.Color0,
          Color1 = vm.Color1,
          Color2 = vm.Color2,
          Color3 = vm.Color3,
          Color4 = vm.Color4,
          Color5 = vm.Color5,
          Color6 = vm.Color6,
          ShowIsoCurves = vm.ShowIsoCurves,
          UseStaticDirections = vm.UseStaticDirections,
          DiscardGap = vm.DiscardGap,
          Falloff = vm.Falloff,
          Direction = vm.Direction,
          Point = vm.Point
        };

        _profiles[modeName] = profile;
        var jsonData = JsonConvert.SerializeObject(_profiles, Formatting.Indented);
        var child = RhinoAppSettings.AddChild("ZebraAnalysis");
        child.SetString("profiles", jsonData);
      }

      void LoadSettings(Zebra2AnalysisViewModel vm)
      {
        // Looks up the current mode's profile by name. Without a saved profile, the view model
        // keeps its current values, such as the canned values SetCannedMode has just applied.
        var modeName = vm.CannedModes[vm.SelectedModeIndex].Name;
        if (_profiles.TryGetValue(modeName, out var profile))
        {
          vm.Frequency = profile.Frequency;
          vm.StripeSize = profile.StripeSize;
          vm.RotationDegrees = profile.RotationDegrees;
          vm.ColorGap = profile.ColorGap;
          vm.Color0 = profile.Color0;
          vm.Color1 = profile.Color1;
          vm.Color2 = profile.Color2;
          vm.Color3 = profile.Color3;
          vm.Color4 = profile.Color4;
          vm.Color5 = profile.Color5;
          vm.Color6 = profile.Color6;
          vm.ShowIsoCurves = profile.ShowIsoCurves;
          vm.UseStaticDirections = profile.UseStaticDirections;
          vm.DiscardGap = profile.DiscardGap;
          vm.Falloff = profile.Falloff;
          vm.Direction = profile.Direction;
          vm.Point = profile.Point;
        }
      }

      // Restore all zebra settings to the factory defaults shown on first run.
      void SessionRestoreDefaults()
      {
        // Sets the shared fields to fixed values. Stripe size and colors are not set here; they
        // are left to the SetCannedMode call below.
        vm.ColorGap = Eto.Drawing.Colors.Black;
        vm.Falloff = 0.020;
        vm.Frequency = 30;
        vm.RotationDegrees = 0;
        vm.UseStaticDirections = false;
        vm.ShowIsoCurves = false;
        vm.Direction = new Vector3d(0, 0, 1);
        vm.DiscardGap = false;

        // Together with the null string stored below, this drops every saved profile, both in
        // memory and in the application settings.
        _profiles.Clear();

        // Re-select the current mode so its canned parameters are restored.
        var index = vm.SelectedModeIndex;
        vm.SetCannedMode(index);

        var child = RhinoAppSettings.AddChild("ZebraAnalysis");
        child.SetString("profiles", null);
      }

      void UpdateColorGapEnabled()
      {
        // A size slider at 100, within 0.01, counts as a solid stripe with no gap: 99.995 counts
        // but 99.9 does not. In that case, or when DiscardGap is on, the background swatch and its
        // label are disabled.
        var isSolidStripe = stripesize.Value1.HasValue &&
                            Math.Abs(stripesize.Value1.Value - 100) < 0.01;
        colorGap.Enabled = !(isSolidStripe || vm.DiscardGap);
        colorGapLabel.Enabled = !(isSolidStripe || vm.DiscardGap);
      }

      // Ray and Point modes apply no rotation, so disable the rotation row.
      void UpdateRotationControlsVisibility()
      {
        // Enabled state follows the iso-draw mode the view model reports now, so this runs after
        // each mode change.
        var mode = vm.CurrentIsoDrawMode();
        if (mode == IsoDrawMode.Ray || mode == IsoDrawMode.Point)
        {
          rotation.Enabled = false;
          rotationLabel.Enabled = false;
        }
        else
        {
          rotation.Enabled = true;
          rotationLabel.Enabled = true;
        }
      }
    }

    /// <summary>
    /// Runs an interactive pick that edits the iso-draw effect settings live, and returns at once
    /// if a get is already running in this document. Point mode picks a single location. Other
    /// modes pick From, then To, and use the unitized vector between the two as the direction.
    /// Cancelling restores the values held before the pick.
    /// </summary>
    void SetZebraDirection(RhinoDoc doc, Zebra2AnalysisViewModel vm)
    {
      if (RhinoGet.InGet(doc))
        return;

      // Reset DragAngle on any Set Direction/Position picker invocation.
      vm.RotationDegrees = 0;

      var mode = vm.CurrentIsoDrawMode();
      var settings = ApplicationSettings.ZebraAnalysisSettings.GetIsoDrawEffect();
      // Saved before any preview, so a cancelled Point pick can put it back.
      var originalPoint = settings.Point;
      var getPoint = new GetPoint();

      // Point mode: pick a single location.
      if (mode == IsoDrawMode.Point)
      {
        getPoint.SetCommandPrompt(Localization.LocalizeString("Location", 3235));
        getPoint.MouseMove += (s, e) =>
        {
          // Each mouse move writes the hovered point straight into the application settings, which
          // gives a live preview.
          settings.Point = e.Point;
          ApplicationSettings.ZebraAnalysisSettings.SetIsoDrawEffect(settings);
        };
        // Any result other than a picked point, such as a cancel, restores the original point. A
        // successful pick keeps the value written by the last mouse move.
        if (getPoint.Get() != GetResult.Point)
        {
          settings.Point = originalPoint;
          ApplicationSettings.ZebraAnalysisSettings.SetIsoDrawEffect(settings);
        }
        return;
      }

      // Other modes: pick a start point and a direction.
      getPoint.SetCommandPrompt(Localization.LocalizeString("From", 3236));
      // Cancelling the From pick leaves the settings untouched, since no preview has been written
      // yet.
      if (getPoint.Get() != GetResult.Point)
        return;

      // Read after the first pick but before any preview, so these are the values to restore if
      // the To pick is cancelled.
      var originalPoint2 = settings.Point;
      var originalDirection = settings.Direction;

      getPoint.SetCommandPrompt(Localization.LocalizeString("To", 3237));
      var lineStartPoint = getPoint.Point();

      // Full-frame redraw with a rubber-band line from the start point, so the preview refreshes
      // as the direction changes.
      getPoint.FullFrameRedrawDuringGet = true;
      getPoint.DrawLineFromPoint(lineStartPoint, false);
      getPoint.MouseMove += (s, e) =>
      {
        settings.Point = lineStartPoint;
        var dir = e.Point - lineStartPoint;
        dir.Unitize();
        settings.Direction = dir;
        ApplicationSettings.ZebraAnalysisSettings.SetIsoDrawEffect(settings);
      };

      var result = getPoint.Get();

      // On cancel, the point and direction revert and the views redraw. On success, the last
      // previewed point and direction stay, with no extra redraw here.
      if (result != GetResult.Point)
      {
        settings.Point = originalPoint2;
        settings.Direction = originalDirection;
        ApplicationSettings.ZebraAnalysisSettings.SetIsoDrawEffect(settings);
        doc.Views.Redraw();
      }
      return;
    }
  }
}
