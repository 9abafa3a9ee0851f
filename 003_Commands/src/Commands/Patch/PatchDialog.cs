/*
 * Builds the Eto form through which the user sets up a patch surface, with the controls bound to a
 * PatchViewModel that is held as the form's DataContext. The constructor links the view model's
 * commands and properties to buttons, sliders, numeric boxes and checkboxes, then nests them in
 * table layouts, two of which sit in collapsible sections for UV control and tolerances. Most
 * values go back to the view model through two-way bindings, but the sliders write their value
 * only when a drag ends. Finishing (by OK, the G key, an alternate-button mouse release or the
 * view model's FinishEvent) adds the result, saves which sections are expanded and closes;
 * cancelling only closes. Closing detaches the view-model handlers, calls RestorePatch, disposes
 * the preview and clears the DataContext.
 */
using System;
using System.Collections.Generic;
using Eto.Drawing;
using Eto.Forms;
using Rhino;
using Rhino.Commands;
using Rhino.Display;
using Rhino.DocObjects;
using Rhino.Geometry;
using Rhino.UI;
using Rhino.UI.Controls;
using Rhino.Runtime;
using Newtonsoft.Json;
using Rhino.Resources;
using Rhino.Resources.Assets.Rhino.Eto;
using static Rhino.UI.Localization;

namespace Commands.Commands.Patch
{
  internal class PatchDialog : Form
  {
    /// <summary>
    /// Static icons are shared by every dialog instance; getIcon picks among them for the
    /// constraint test marks.
    /// </summary>
    private static readonly Icon imgPass = Icons.TryGet(ResourceIds.CheckPassSvg, new Size(12, 12));
    private static readonly Icon imgFail = Icons.TryGet(ResourceIds.CheckFailSvg, new Size(12, 12));
    /// <summary>
    /// A blank, fully transparent bitmap of the same 12×12 size as the pass and fail icons, shown
    /// while a test result is unknown.
    /// </summary>
    private static readonly Icon emptyIcon = new Icon(1f, new Bitmap(new Size(12, 12), PixelFormat.Format32bppRgba));
    /// <summary>
    /// Kept as fields, unlike the other controls, because SaveDialogState and LoadDialogState read
    /// and set their Expanded state after construction.
    /// </summary>
    private Rhino.UI.Controls.ExpanderHeader uvSection;
    private Rhino.UI.Controls.ExpanderHeader toleranceSection;

    /// <summary>
    /// Returns null once OnClosing has cleared the DataContext, so every handler that uses it
    /// checks for null first.
    /// </summary>
    private PatchViewModel ViewModel
    {
      get
      {
        return DataContext as PatchViewModel;
      }
    }

    /// <summary>
    /// Created by the one-argument constructor and disposed and set to null in OnClosing, so it
    /// must not be used after the form closes.
    /// </summary>
    public PatchPreview Preview { get; private set; }

    public GButtonView GButtons { get; private set; }

    /// <summary>
    /// The form's Enabled is bound two-way to UIEnabled, so this redraws all child controls
    /// whenever the view model turns the UI on or off.
    /// </summary>
    protected override void OnEnabledChanged(EventArgs e)
    {
      Invalidate(invalidateChildren: true);
    }

    public PatchDialog(PatchViewModel viewModel)
      : this(viewModel, new PatchPreview(viewModel), new GButtonView(viewModel))
    {
    }

    /// <summary>
    /// Maps the tri-state test result to an icon: true gives pass, false gives fail, and null (no
    /// result yet) gives the blank icon.
    /// </summary>
    private Icon getIcon(bool? property)
    {
      if (property == true)
        return PatchDialog.imgPass;
      else if (property == false)
        return PatchDialog.imgFail;
      else
        return PatchDialog.emptyIcon;
    }

    /// <summary>
    /// Refreshes only the one pass/fail mark whose property changed; other property names fall
    /// through without effect.
    /// </summary>
    private void OnViewModelPropertyChanged(object sender, System.ComponentModel.PropertyChangedEventArgs args)
    {
      var vm = ViewModel;
      if (vm == null) 
        return;

      if (args.PropertyName == nameof(PatchViewModel.G0Internal))
      {
        // The null checks are needed because the handler is subscribed before the four mark panels
        // are created later in the constructor, so a change raised during construction would
        // otherwise hit a null panel.
        if (_passOrFailMarkInt != null) _passOrFailMarkInt.Content = getIcon(vm.G0Internal);
      }

      if (args.PropertyName == nameof(PatchViewModel.G0))
      {
        if (_passOrFailMarkG0 != null) _passOrFailMarkG0.Content = getIcon(vm.G0);
      }

      if (args.PropertyName == nameof(PatchViewModel.G1))
      {
        if (_passOrFailMarkG1 != null) _passOrFailMarkG1.Content = getIcon(vm.G1);
      }

      if (args.PropertyName == nameof(PatchViewModel.G2))
      {
        if (_passOrFailMarkG2 != null) _passOrFailMarkG2.Content = getIcon(vm.G2);
      }
    }

    public PatchDialog(PatchViewModel viewModel, PatchPreview preview, GButtonView buttonView)
    {
      this.Title = LocalizeString("Patch", 2878);
      // The DataContext must be set before any BindDataContext call below, since those bindings
      // resolve against it; a null view model throws ArgumentNullException here.
      DataContext = viewModel ?? throw new ArgumentNullException(nameof(viewModel));
      // Unsubscribed in OnClosing together with FinishEvent and CancelEvent.
      viewModel.PropertyChanged += OnViewModelPropertyChanged;

      this.GButtons = buttonView;
      this.Preview = preview;
      this.Preview.Enabled = true;
      this.BindDataContext(f => f.Enabled, (PatchViewModel vm) => vm.UIEnabled, DualBindingMode.TwoWay);
      this.Resizable = false;
      this.AutoSize = true;
      this.Maximizable = false;
      this.Minimizable = false;

      // Base width shared by most value controls; some buttons add 20 or 40 to it to fit their
      // text.
      int controlWidth = 100;
      Button constraintsButton = new Button()
      {
        Text = LocalizeString("Constraints", 2879),
        ToolTip = LocalizeString("Select or add constraints", 2880),
        Width = controlWidth + 20
      };
      constraintsButton.Command = viewModel.SelectConstraintsCommand;
      var deleteConstraintsButton = new ImageButton
      {
        ToolTip = LocalizeString("Remove constraints", 2881),
        Width = 40,
        Image =  viewModel.HasConstraints ? Icons.TryGet(ResourceIds.Svg_namedItemDeleteHotSvg, new Size(16, 16)) : Icons.TryGet(ResourceIds.Svg_namedItemDeleteGraySvg, new Size(16, 16))
    };
      deleteConstraintsButton.Command = viewModel.ClearConstraintsCommand;
      deleteConstraintsButton.BindDataContext(ib => ib.Image, Binding.Property<PatchViewModel, bool>(vm => vm.HasConstraints)
                                                                         .Convert<Image>(has => has
                                                                                           ? Icons.TryGet(ResourceIds.Svg_namedItemDeleteHotSvg, new Size(16, 16))
                                                                                           : Icons.TryGet(ResourceIds.Svg_namedItemDeleteGraySvg, new Size(16, 16))));
      // The remove button is enabled only while constraints exist.
      deleteConstraintsButton.BindDataContext<ImageButton, PatchViewModel, bool>(
        c => c.Enabled,
        vm => vm.HasConstraints,
        DualBindingMode.TwoWay);

      Button directionControlButton = new Button()
      {
        Text = LocalizeString("Starting surface", 1598),
        ToolTip = LocalizeString("Select starting surface", 2883),
        Width = controlWidth + 40
      };
      directionControlButton.Command = viewModel.SelectInputSurfaceCommand;
      var deleteDirectionControlButton = new ImageButton
      {
        ToolTip = LocalizeString("Remove starting surface", 2884),
        Width = 40,
        Image = viewModel.InputSurface != null ? Icons.TryGet(ResourceIds.Svg_namedItemDeleteHotSvg, new Size(16, 16)) : Icons.TryGet(ResourceIds.Svg_namedItemDeleteGraySvg, new Size(16, 16))
      };
      deleteDirectionControlButton.Command = viewModel.ClearInputSurfaceCommand;
      deleteDirectionControlButton.BindDataContext(ib => ib.Image, Binding.Property<PatchViewModel, ObjRef>(vm => vm.InputSurface)
                                                                      .Convert<Image>(srf => srf != null
                                                                                        ? Icons.TryGet(ResourceIds.Svg_namedItemDeleteHotSvg, new Size(16, 16))
                                                                                        : Icons.TryGet(ResourceIds.Svg_namedItemDeleteGraySvg, new Size(16, 16))));
      CheckBox deleteDirectionControlCheckbox = new CheckBox
      {
        Text = LocalizeString("Delete starting surface", 3414)
      };
      // DeleteInput is a nullable bool: null shows as unchecked, and a cleared (indeterminate) box
      // is written back as false.
      deleteDirectionControlCheckbox.BindDataContext(
        c => c.Checked,
        Binding.Property((PatchViewModel vm) => vm.DeleteInput)
               .Convert(b => (bool?)(b ?? false), c => c ?? false),
        DualBindingMode.TwoWay);

      // A null DeleteInput also disables the checkbox, so null means the option does not apply
      // rather than off.
      deleteDirectionControlCheckbox.BindDataContext(
        c => c.Enabled,
        Binding.Property((PatchViewModel vm) => vm.DeleteInput)
               .Convert(b => b != null),
        DualBindingMode.OneWay);

      CheckBox preserveEdgesCheckbox = new CheckBox
      {
        Text = LocalizeString("Preserve edges", 3415)
      };
      // Same nullable pattern as the delete checkbox: null shows unchecked and disabled.
      preserveEdgesCheckbox.BindDataContext(
        c => c.Checked,
        Binding.Property((PatchViewModel vm) => vm.PreserveEdges)
               .Convert(b => (bool?)(b ?? false), c => c ?? false),
        DualBindingMode.TwoWay);

      preserveEdgesCheckbox.BindDataContext(
        c => c.Enabled,
        Binding.Property((PatchViewModel vm) => vm.PreserveEdges)
               .Convert(b => b != null),
        DualBindingMode.OneWay);

      // The view model can end the dialog itself through these events, which run the same handlers
      // as the OK and Cancel buttons.
      viewModel.FinishEvent += HandleFinishEvent;
      viewModel.CancelEvent += HandleCancelEvent;
      var okButton = new Button { Text = LocalizeString("OK", 2885) };
      var cancelButton = new Button { Text = LocalizeString("Cancel", 2886) };
      okButton.Click += HandleFinishEvent;
      cancelButton.Click += HandleCancelEvent;
      // OK stays disabled until at least one constraint exists, so the dialog cannot finish
      // without constraints.
      okButton.BindDataContext(b => b.Enabled, (PatchViewModel vm) => vm.HasConstraints, DualBindingMode.TwoWay);
      var restoreButton = new ImageButton(ResourceIds.Svg_namedItemRestoreHotSvg, LocalizeString("Restore Defaults", 2887));
      restoreButton.Click += (sender, args) => { ResetDialogToDefault(); };
      restoreButton.CanFocus = true;
      var deviationsButton = new ImageButton(ResourceIds.Svg_GlobalEdgeContinuitySvg, LocalizeString("Show deviations", 3610));
      // Opens the global edge continuity panel for the document of the view model passed to this
      // constructor.
      deviationsButton.Click += (sender, args) => { global::Commands.Commands.GlobalEdgeContinuity.GlobalEdgeContinuityCommand.ShowPanelForDataProvider(viewModel.Document); };
      deviationsButton.CanFocus = true;
      var helpButton = new ImageButton(ResourceIds.Svg_namedItemHelpSvg, LocalizeString("Help", 2888));
      helpButton.CanFocus = true;
      helpButton.Click += (a, b) => CallForHelp();
      var buttonRow = new RhinoButtonRow
      {
        Spacing = 0
      };

      buttonRow.AddButton(deviationsButton);
      buttonRow.AddButton(restoreButton);
      buttonRow.AddButton(helpButton);
      CheckBox previewCheckbox = new CheckBox { Text = LocalizeString("Preview", 2903) };
      // Converts between the bool Preview property and the checkbox's nullable Checked, treating
      // an indeterminate box as false.
      previewCheckbox.BindDataContext(
        c => c.Checked,
        Binding.Property((PatchViewModel vm) => vm.Preview).Convert(
          b => (bool?)b, b => b ?? default(bool)));
      Label allConstraintsLabel = new Label
      {
        Text = LocalizeString("Set all constraints", 3609),
        ToolTip = LocalizeString("Set all edge constraints to the same continuity", 2890)
      };
      Button g0button = new Button
      {
        Width = 30,
        Text = "G0",
        ToolTip = LocalizeString("Set all edge constraints to G0", 2891)
      };
      // Each of the three set-all buttons does nothing without a view model or without
      // constraints; otherwise it applies one continuity to every brep-edge constraint.
      g0button.Click += (sender, args) =>
      {
        var vm = ViewModel;
        if (vm == null)
          return;
        if (!vm.HasConstraints)
          return;
        vm.SetConstraintsContinuity(ComponentIndexType.BrepEdge, PatchContinuity.G0);
      };
      Button g1Button = new Button
      {
        Width = 30,
        Text = "G1",
        ToolTip = LocalizeString("Set all edge constraints to G1", 2892)
      };
      g1Button.Click += (sender, args) =>
      {
        var vm = ViewModel;
        if (vm == null)
          return;
        if (!vm.HasConstraints)
          return;
        vm.SetConstraintsContinuity(ComponentIndexType.BrepEdge, PatchContinuity.G1);
      };
      Button g2Button = new Button
      {
        Width = 29,
        Text = "G2",
        ToolTip = LocalizeString("Set all edge constraints to G2", 2893)
      };
      g2Button.Click += (sender, args) =>
      {
        var vm = ViewModel;
        if (vm == null)
          return;
        if (!vm.HasConstraints)
          return;
        vm.SetConstraintsContinuity(ComponentIndexType.BrepEdge, PatchContinuity.G2);
      };
      Label g0Label = new Label
      {
        Text = LocalizeString("G0", 2894),
        TextAlignment = TextAlignment.Center
      };

      Label intLabel = new Label
      {
        Text = LocalizeString("Int", 2895),
        TextAlignment = TextAlignment.Center
      };
      // Initial icons come straight from the view model; later changes arrive through
      // OnViewModelPropertyChanged.
      _passOrFailMarkInt = new Panel { Content = getIcon(viewModel.G0Internal) };
      _passOrFailMarkG0 = new Panel { Content = getIcon(viewModel.G0) };
      _passOrFailMarkG1 = new Panel { Content = getIcon(viewModel.G1) };
      _passOrFailMarkG2 = new Panel { Content = getIcon(viewModel.G2) };
      Label g1Label = new Label
      {
        Text = LocalizeString("G1", 2896),
        TextAlignment = TextAlignment.Center
      };
      Label g2Label = new Label
      {
        Text = LocalizeString("G2", 2897),
        TextAlignment = TextAlignment.Center
      };

      Rhino.UI.Controls.Slider stiffnessSlider = new Rhino.UI.Controls.Slider(this, false)
      {
        Width = controlWidth,
        Decimals = 0,
        Increment = 1,
        ShowSettings = false,
      };
      // The binding only carries view-model values to the slider; user changes go back through the
      // PropertyChanged handler below.
      stiffnessSlider.BindDataContext(sl => sl.Value1, (PatchViewModel vm) => vm.Stiffness, DualBindingMode.OneWay);
      // Stiffness runs from 0 to 100 in whole steps.
      stiffnessSlider.SetMinMax(0, 100);
      stiffnessSlider.Value1 = 0;
      stiffnessSlider.Height = 20;
      stiffnessSlider.PropertyChanged += (s, e) =>
      {
        var slider = (s as Rhino.UI.Controls.Slider);
        if (slider == null)
          return;
        // Writing back only on OnEndChanged means a drag sends one value when released, not every
        // intermediate position; a slider with no value is ignored.
        if (e.PropertyName.Equals(nameof(Rhino.UI.Controls.Slider.OnEndChanged)))
        {
          if (slider.Value1.HasValue)
          {
            var vm = ViewModel;
            if (vm != null)
              vm.Stiffness = slider.Value1.Value;
          }
        }
      };
      stiffnessSlider.BindDataContext(sl => sl.Enabled, (PatchViewModel vm) => vm.StiffnessEnabled, DualBindingMode.OneWay);

      CheckBox refineCheckbox = new CheckBox { Text = LocalizeString("Refine", 2902) };
      refineCheckbox.BindDataContext(
        c => c.Checked,
        Binding.Property((PatchViewModel vm) => vm.PerformRefinements).Convert(
          b => (bool?)b, b => b ?? default(bool)));

      Rhino.UI.Controls.Slider degreeSlider = new Rhino.UI.Controls.Slider(this, false)
      {
        Width = controlWidth,
        Decimals = 0,
        Increment = 1,
        ShowSettings = false,
      };
      degreeSlider.BindDataContext(sl => sl.Value1, (PatchViewModel vm) => vm.Degree, DualBindingMode.OneWay);
      degreeSlider.BindDataContext(sl => sl.Enabled, (PatchViewModel vm) => vm.DegreeEnabled, DualBindingMode.OneWay);
      // Degree is limited to 3, 4 or 5, and the slider starts at 5.
      degreeSlider.SetMinMax(3, 5);
      degreeSlider.Value1 = 5;
      degreeSlider.Height = 20;
      degreeSlider.PropertyChanged += (s, e) =>
      {
        var slider = (s as Rhino.UI.Controls.Slider);
        if (slider == null)
          return;
        if (e.PropertyName.Equals(nameof(Rhino.UI.Controls.Slider.OnEndChanged)))
        {
          if (slider.Value1.HasValue)
          {
            var vm = ViewModel;
            if (vm != null)
              vm.Degree = slider.Value1.Value;
          }
        }
      };


      // The dropdown gets its DataContext set directly, and its choices and selection are bound by
      // property name strings, so renaming DomainChoiceNames or SelectedDomainString in the view
      // model would break these bindings silently.
      EnumDropDown<RhinoVariationalDomain> domainDropDown = new EnumDropDown<RhinoVariationalDomain>
      {
        Width = 100,
        DataContext = viewModel
      };
      domainDropDown.BindDataContext<IEnumerable<object>>("DataStore", nameof(PatchViewModel.DomainChoiceNames), DualBindingMode.TwoWay);
      domainDropDown.SelectedKeyBinding.BindDataContext("SelectedDomainString");

      // Distance tolerance accepts 0.0000001 to 100 with up to 7 decimals and steps by 0.001.
      NumericUpDownWithUnitParsing distanceTolerance = new NumericUpDownWithUnitParsing(true)
      {
        Width = controlWidth,
        Value = viewModel.Tol,
        MaximumDecimalPlaces = 7,
        Increment = 1.0 * 0.001,
        MinValue = 0.0000001,
        MaxValue = 100,
      };
      distanceTolerance.BindDataContext(
        s => s.Value,
        (PatchViewModel vm) => vm.Tol,
        DualBindingMode.TwoWay);
      // With this mode the bound Tol is updated when editing ends or on a scroll step, not on each
      // keystroke.
      distanceTolerance.ValueUpdateMode = NumericUpDownWithUnitParsingUpdateMode.OnEndEditingAndScroll;

      // Angle tolerance accepts 0.01 to 180 with 2 decimals and steps by 0.01.
      NumericUpDownWithUnitParsing angleTolerance = new NumericUpDownWithUnitParsing(true)
      {
        Width = controlWidth,
        Value = viewModel.ATol,
        MaximumDecimalPlaces = 2,
        Increment = 1 * 0.01,
        MinValue = 0.01,
        MaxValue = 180,
      };
      angleTolerance.BindDataContext(
        s => s.Value,
        (PatchViewModel vm) => vm.ATol,
        DualBindingMode.TwoWay);
      angleTolerance.ValueUpdateMode = NumericUpDownWithUnitParsingUpdateMode.OnEndEditingAndScroll;
      // The relative curvature value is a fraction, so its range stops at 1.
      NumericUpDownWithUnitParsing curvatureValue = new NumericUpDownWithUnitParsing(true)
      {
        Width = controlWidth,
        Value = viewModel.CTol,
        MaximumDecimalPlaces = 7,
        Increment = 1 * 0.001,
        MinValue = 0.0000001,
        MaxValue = 1,
      };
      curvatureValue.BindDataContext(
        s => s.Value,
        (PatchViewModel vm) => vm.CTol,
        DualBindingMode.TwoWay);
      curvatureValue.ValueUpdateMode = NumericUpDownWithUnitParsingUpdateMode.OnEndEditingAndScroll;
      // The lower bound is 1 / 2^32 ≈ 2.33e-10; the long shift is needed because an int 1 << 32
      // has its shift count masked to 0 and would give 1, making the minimum 1.0.
      NumericUpDownByOrderOfMagnitude flatCurvatureRadius = new NumericUpDownByOrderOfMagnitude
      {
        Width = controlWidth,
        Value = viewModel.FlatRadius,
        MinValue = 1.0 / (1L << 32),
        MaxValue = Double.MaxValue
      };
      flatCurvatureRadius.BindDataContext(
        s => s.Value, 
        (PatchViewModel vm) => vm.FlatRadius,
        DualBindingMode.TwoWay);
      flatCurvatureRadius.ValueUpdateMode = NumericUpDownWithUnitParsingUpdateMode.OnEndEditingAndScroll;

      // Internal tolerance uses the same range and step as distance tolerance.
      NumericUpDownWithUnitParsing internalTolerance = new NumericUpDownWithUnitParsing(true)
      {
        Width = controlWidth,
        Value = viewModel.ITol,
        MaximumDecimalPlaces = 7,
        Increment = 1 * 0.001,
        MinValue = 0.0000001,
        MaxValue = 100,
      };
      internalTolerance.BindDataContext(
        s => s.Value,
        (PatchViewModel vm) => vm.ITol,
        DualBindingMode.TwoWay);
      internalTolerance.ValueUpdateMode = NumericUpDownWithUnitParsingUpdateMode.OnEndEditingAndScroll;

      // Rotation runs from 0 to 90 and starts at the view model's current UVRotation.
      Rhino.UI.Controls.Slider rotationSlider = new Rhino.UI.Controls.Slider(this, false)
      {
        Width = controlWidth,
        Decimals = 0,
        Increment = 5,
        ShowSettings = false,
      };
      rotationSlider.BindDataContext(sl => sl.Value1, (PatchViewModel vm) => vm.UVRotation, DualBindingMode.OneWay);
      rotationSlider.SetMinMax(0.0, 90.0);
      rotationSlider.Value1 = viewModel.UVRotation;
      rotationSlider.Height = 20;
      rotationSlider.PropertyChanged += (s, e) =>
      {
        var slider = (s as Rhino.UI.Controls.Slider);
        if (slider == null)
          return;
        // Unlike the stiffness and degree handlers, a missing slider value is written as 0.0
        // rather than skipped.
        if (e.PropertyName.Equals(nameof(Rhino.UI.Controls.Slider.OnEndChanged)))
        {
          var vm = ViewModel;
          if (vm != null)
            vm.UVRotation = slider.Value1 ?? 0.0;
        }
      };
      rotationSlider.BindDataContext(sl => sl.Enabled, (PatchViewModel vm) => vm.RotationEnabled, DualBindingMode.OneWay);

      // The initial value is read from the view model's Model, while the binding below goes
      // through SpansU on the view model itself.
      NumericUpDownWithUnitParsing uSpansUpDown = new NumericUpDownWithUnitParsing(true)
      {
        Width = controlWidth,
        Value = viewModel.Model.SpansU,
        Increment = 1,
        MaximumDecimalPlaces = 0,
        MinValue = 1,
        MaxValue = 30,
      };
      // A null span count shows as 1; going back, the double is cast to int, which truncates (for
      // example 3.0 becomes 3).
      uSpansUpDown.BindDataContext(
        s => s.Value,
        Binding.Property((PatchViewModel vm) => vm.SpansU).Convert(v => (double)(v ?? 1), d => (int?)d),
        DualBindingMode.TwoWay);
      uSpansUpDown.BindDataContext(sl => sl.Enabled, (PatchViewModel vm) => vm.USpansEnabled, DualBindingMode.OneWay);
      uSpansUpDown.ValueUpdateMode = NumericUpDownWithUnitParsingUpdateMode.OnEndEditingAndScroll;

      NumericUpDownWithUnitParsing vSpansUpDown = new NumericUpDownWithUnitParsing(true)
      {
        Width = controlWidth,
        Value = viewModel.Model.SpansV,
        Increment = 1,
        MaximumDecimalPlaces = 0,
        MinValue = 1,
        MaxValue = 30,
      };
      vSpansUpDown.BindDataContext(
        s => s.Value,
        Binding.Property((PatchViewModel vm) => vm.SpansV).Convert(v => (double)(v ?? 1), d => (int?)d),
        DualBindingMode.TwoWay);
      vSpansUpDown.BindDataContext(sl => sl.Enabled, (PatchViewModel vm) => vm.VSpansEnabled, DualBindingMode.OneWay);
      vSpansUpDown.ValueUpdateMode = NumericUpDownWithUnitParsingUpdateMode.OnEndEditingAndScroll;

      // The bar is shown only while InProgress is true and tracks ProgressValue on a 0 to 100
      // scale.
      ProgressBar processingAnimation = new ProgressBar
      {
        Height = 7,
        MinValue = 0,
        MaxValue = 100
      };
      processingAnimation.BindDataContext(
        pb => pb.Visible,
        (PatchViewModel vm) => vm.InProgress,
        DualBindingMode.TwoWay);
      processingAnimation.BindDataContext(
        pb => pb.Value,
        (PatchViewModel vm) => vm.ProgressValue,
        DualBindingMode.TwoWay);

      // Top block: the row of icon buttons, then the constraints button with its remove button
      // beside it.
      var panel = new TableLayout
      {
        Spacing = Rhino.UI.Controls.RhinoLayout.Spacing(Rhino.UI.Controls.RhinoLayout.SpacingType.Small),

        Rows =
          {
        new TableRow(new TableCell(new TableLayout(new TableRow(new TableCell(buttonRow))))),

        new TableRow(
        new TableCell(new TableLayout
        {
          Spacing = Rhino.UI.Controls.RhinoLayout.Spacing(Rhino.UI.Controls.RhinoLayout.SpacingType.Small),
          Rows = { new TableRow(new TableCell(constraintsButton, true), deleteConstraintsButton) }
        }))
          }
      };

      var constraintsLayout = new DynamicLayout();
      constraintsLayout.BeginVertical(spacing: Rhino.UI.Controls.RhinoLayout.Spacing(Rhino.UI.Controls.RhinoLayout.SpacingType.Small));
      constraintsLayout.AddRow(allConstraintsLabel, null, new TableLayout
      {
        Width = controlWidth,
        Spacing = Rhino.UI.Controls.RhinoLayout.Spacing(Rhino.UI.Controls.RhinoLayout.SpacingType.Small),
        Rows =
        {
          new TableRow(g0button, g1Button, g2Button),
        }
      });
      constraintsLayout.AddRow(new Label
      {
        Text = LocalizeString("Stiffness", 2898),
        ToolTip = LocalizeString("Higher values give flatter result.", 3440)
      }, null, stiffnessSlider);
      Label degreeLabel = new Label { Text = LocalizeString("Degree", 2899) };
      // The degree label is dimmed whenever a starting surface is selected, while the degree
      // slider itself follows DegreeEnabled.
      degreeLabel.BindDataContext(
        s => s.Enabled,
        Binding.Property((PatchViewModel vm) => vm.InputSurface)
               .Convert(srf => srf == null));
      constraintsLayout.AddRow(degreeLabel, null, degreeSlider);
      constraintsLayout.AddRow(new Label { Text = LocalizeString("Domain", 2900) }, null, domainDropDown);
      constraintsLayout.EndVertical();

      var optionsLayout = new TableLayout
      {
        Spacing = Rhino.UI.Controls.RhinoLayout.Spacing(Rhino.UI.Controls.RhinoLayout.SpacingType.Small),
        Rows =
        {
          new TableRow(refineCheckbox),
          new TableRow(previewCheckbox)
        }
      };

      Label uvRotationLabel = new Label { Text = LocalizeString("UV Rotation", 2904), ToolTip = LocalizeString("Rotate the UV directions of the surface", 3441) };
      Label uSpansLabel = new Label { Text = LocalizeString("U Spans", 2905), ToolTip = LocalizeString("Initial surface spans in U-direction", 3442) };
      Label vSpansLabel = new Label { Text = LocalizeString("V Spans", 2906), ToolTip = LocalizeString("Initial surface spans in V-direction", 3443) };
      // The UV labels follow the same enabled flags as their controls so a disabled row dims as a
      // whole.
      uvRotationLabel.BindDataContext(
        s => s.Enabled,
        (PatchViewModel vm) => vm.RotationEnabled,
        DualBindingMode.OneWay);
      uSpansLabel.BindDataContext(
        s => s.Enabled,
        (PatchViewModel vm) => vm.USpansEnabled,
        DualBindingMode.OneWay);
      vSpansLabel.BindDataContext(
        s => s.Enabled,
        (PatchViewModel vm) => vm.VSpansEnabled,
        DualBindingMode.OneWay);

      var uvTable = new TableLayout
      {
        Spacing = Rhino.UI.Controls.RhinoLayout.Spacing(Rhino.UI.Controls.RhinoLayout.SpacingType.Small),
        Rows =
        {
          new TableRow(uvRotationLabel, null, rotationSlider),
          new TableRow(uSpansLabel, null, uSpansUpDown),
          new TableRow(vSpansLabel, null, vSpansUpDown)
        }
      };

      var toleranceTable = new TableLayout
      {
        Spacing = Rhino.UI.Controls.RhinoLayout.Spacing(Rhino.UI.Controls.RhinoLayout.SpacingType.Small),
        Rows =
        {
          new TableRow(new Label { Text = LocalizeString("Distance", 2907) }, null, distanceTolerance),
          new TableRow(new Label { Text = LocalizeString("Angle", 2908) }, null, angleTolerance),
          new TableRow(new Label { Text = LocalizeString("Curvature", 2708) }),
          new TableRow(
            new TableCell(new TableLayout() { Padding = Rhino.UI.Controls.RhinoLayout.Padding(Rhino.UI.Controls.RhinoLayout.PaddingType.ExtraSmall), Rows =
            {
              new TableRow(new Label { Text = LocalizeString("Relative", 1599), ToolTip = LocalizeString("Relative curvature comparison. Give a fraction [0..1] of allowed relative curvature difference.", 2725) }),
            } }),
            null,
            curvatureValue),
          new TableRow(
            new TableCell(new TableLayout(){ Padding = Rhino.UI.Controls.RhinoLayout.Padding(Rhino.UI.Controls.RhinoLayout.PaddingType.ExtraSmall), Rows =
            {
              new TableRow(new Label { Text = LocalizeString("Flat radius", 1600), ToolTip = LocalizeString("A radius of curvature that is equal or larger than the flat radius\nwill be interpreted as flat (that is, having zero curvature).", 3448) }),
            } }),
            null,
            flatCurvatureRadius),
          new TableRow(new Label { Text = LocalizeString("Internal", 2909) }, null, internalTolerance),
        }
      };

      var inputSurfaceOptions = new TableLayout
      {
        Padding = Rhino.UI.Controls.RhinoLayout.Padding(Rhino.UI.Controls.RhinoLayout.PaddingType.Small),
        Spacing = Rhino.UI.Controls.RhinoLayout.Spacing(Rhino.UI.Controls.RhinoLayout.SpacingType.Small),
        Rows =
        {
          new TableRow(deleteDirectionControlCheckbox),
          new TableRow(preserveEdgesCheckbox)
        }
      };
      // The delete and preserve-edges options are hidden entirely while no starting surface is
      // selected.
      inputSurfaceOptions.BindDataContext(
        s => s.Visible,
        Binding.Property((PatchViewModel vm) => vm.InputSurface)
               .Convert(srf => srf != null));

      uvSection = new ExpanderHeader();
      uvSection.ContentPanel.Content = new TableLayout() {
        Padding = Rhino.UI.Controls.RhinoLayout.Padding(Rhino.UI.Controls.RhinoLayout.PaddingType.Small),
        Spacing = Rhino.UI.Controls.RhinoLayout.Spacing(Rhino.UI.Controls.RhinoLayout.SpacingType.Small),
        Rows =
          {
          new TableRow(uvTable),
          new TableRow(new TableCell(new TableLayout
          {
            Spacing = Rhino.UI.Controls.RhinoLayout.Spacing(Rhino.UI.Controls.RhinoLayout.SpacingType.Small),
            Rows = { new TableRow(new TableCell(directionControlButton, true), deleteDirectionControlButton) }
          })),
          new TableRow(new TableCell(inputSurfaceOptions))
        }
      };
      uvSection.UseLargeText = false;
      // Both sections start collapsed; LoadDialogState can reopen them from saved state.
      uvSection.Expanded = false;
      uvSection.SetHeaderContent(LocalizeString("UV Control", 1601));

      toleranceSection = new ExpanderHeader();
      toleranceSection.ContentPanel.Content = toleranceTable;
      toleranceSection.UseLargeText = false;
      toleranceSection.Expanded = false;
      toleranceSection.SetHeaderContent(LocalizeString("Tolerances", 2911));

      var layout = new TableLayout
      {
        Spacing = Rhino.UI.Controls.RhinoLayout.Spacing(Rhino.UI.Controls.RhinoLayout.SpacingType.Small),
        Rows =
        {
          new TableRow(panel),
          new TableRow(constraintsLayout),
          new TableRow(optionsLayout),
          new TableRow(new TableCell(uvSection)),
          new TableRow(new TableCell(toleranceSection)),

          new TableRow(new TableCell(LocalizeString("Constraints test results", 2912))),
          new TableRow(
            new TableCell(new TableLayout {
            Rows =
            {
            new TableRow(new TableCell(new TableLayout{Spacing=new Size(3,0),Rows={new TableRow(intLabel,_passOrFailMarkInt)}},false),null,new TableCell(new TableLayout{Spacing=new Size(3,0),Rows={new TableRow(g0Label,_passOrFailMarkG0)}},false),null,new TableCell(new TableLayout{Spacing=new Size(3,0),Rows={new TableRow(g1Label,_passOrFailMarkG1)}},false),null,new TableCell(new TableLayout{Spacing=new Size(3,0),Rows={new TableRow(g2Label,_passOrFailMarkG2)}},false))
            }
          })),

          new TableRow(new TableCell(new TableLayout
          {
            Rows =
            {
              new TableRow(new TableCell(processingAnimation, false)),
            }
          })),
          new TableRow(
          new TableCell(
          new TableLayout
          {
            Spacing = Rhino.UI.Controls.RhinoLayout.Spacing(Rhino.UI.Controls.RhinoLayout.SpacingType.Small),
            Rows =
              {
                Rhino.Runtime.HostUtils.RunningOnOSX ? new TableRow(null, cancelButton, okButton) : new TableRow(null, okButton, cancelButton)
              }
          }
          ))
        }
      };

      Padding = Rhino.UI.Controls.RhinoLayout.Padding(Rhino.UI.Controls.RhinoLayout.PaddingType.Tiny);
      Content = layout;

      // Applied after Content is set so the styling covers the finished layout.
      Rhino.UI.EtoExtensions.UseRhinoStyle(this);
      ShowInTaskbar = false;
    }

    protected override void OnShown(EventArgs e)
    {
      base.OnShown(e);

      // Visible is bound to UIVisible on the first show rather than in the constructor, and the
      // flag stops a second binding from being added if the form is shown again.
      if (!_hasShown)
      {
        this.BindDataContext(f => f.Visible, (PatchViewModel vm) => vm.UIVisible, DualBindingMode.TwoWay);
        _hasShown = true;
      }
    }

    protected override void OnKeyDown(KeyEventArgs e)
    {
      // G finishes and H cancels, using the same handlers as OK and Cancel; the key still reaches
      // the base handler afterwards.
      if (e.Key == Keys.G)
      {
        e.Handled = true;
        HandleFinishEvent(this, EventArgs.Empty);
      }
      else if (e.Key == Keys.H)
      {
        e.Handled = true;
        HandleCancelEvent(this, EventArgs.Empty);
      }
      base.OnKeyDown(e);
    }

    protected override void OnMouseUp(MouseEventArgs e)
    {
      // Releasing the alternate mouse button over the form finishes, as OK does.
      if (e.Buttons == MouseButtons.Alternate)
      {
        e.Handled = true;
        HandleFinishEvent(this, EventArgs.Empty);
      }
    }

    /// <summary>
    /// Cancelling only closes: no result is added and the section state is not saved, though
    /// OnClosing still calls RestorePatch.
    /// </summary>
    void HandleCancelEvent(object sender, EventArgs e)
    {
      Close();
    }

    void HandleFinishEvent(object sender, EventArgs e)
    {
      // The result is added before Close, so it is in place before OnClosing calls RestorePatch on
      // the same view model.
      var vm = ViewModel;
      if (vm != null)
        vm.AddResult();
      SaveDialogState();
      Mouse.SetCursor(Cursors.Default);
      Close();
    }

    public string HelpUrl
    {
      // A relative help topic path that CallForHelp passes to RhinoHelp.Show.
      get { return "commands/patch.htm"; }
    }

    void CallForHelp()
    {
      RhinoHelp.Show(HelpUrl);
    }

    /// <summary>
    /// Set by OnShown after the Visible binding is added.
    /// </summary>
    bool _hasShown;
    private Panel _passOrFailMarkInt;
    private Panel _passOrFailMarkG0;
    private Panel _passOrFailMarkG1;
    private Panel _passOrFailMarkG2;

    protected override void OnClosing(System.ComponentModel.CancelEventArgs e)
    {
      // Detaches every view-model handler added in the constructor so the view model no longer
      // calls into a closed form.
      var vm = ViewModel;
      if (vm != null)
      {
        vm.CancelEvent -= HandleCancelEvent;
        vm.FinishEvent -= HandleFinishEvent;
        vm.PropertyChanged -= OnViewModelPropertyChanged;

        vm.RestorePatch();
      }

      this.Preview?.Dispose();
      this.Preview = null;

      // Clearing the DataContext makes ViewModel return null, which is why the handlers above
      // guard against null.
      DataContext = null;
      base.OnClosing(e);
    }

    internal void SaveDialogState()
    {
      // Only the two expander states are saved, as JSON under the PatchDialogState key of the
      // command settings; this runs only on finish.
      var state = new PatchDialogState()
      {
        UVSectionExpanded = uvSection.Expanded,
        ToleranceSectionExpanded = toleranceSection.Expanded
      };
      string jsonString = JsonConvert.SerializeObject(state);
      PatchCommand.Instance.Settings.SetString("PatchDialogState", jsonString);
    }

    internal void LoadDialogState(PatchDialogState state)
    {
      // A null state leaves both sections as they are, which is collapsed right after
      // construction.
      if (state == null)
        return;
      uvSection.Expanded = state.UVSectionExpanded;
      toleranceSection.Expanded = state.ToleranceSectionExpanded;
    }

    internal void ResetDialogToDefault()
    {
      // Resets the view model's values, then redraws the form; the bound controls pick up the new
      // values through their bindings.
      ViewModel?.ResetToDefaults();
      Invalidate();
    }
  }
}
