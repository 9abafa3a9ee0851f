/*
 * Builds a settings window for a fill-surface operation and ties every control to a
 * FillSrfViewModel that is set as the form's DataContext, so all bindings resolve against that one
 * object. The window's own visibility and enabled state, the OK button and the four constraint
 * result labels all follow view model properties one way. Slider edits reach the view model
 * through TwoWay bindings and also through handlers that write the value when a drag ends. The
 * numeric editors take their values from the view model one way. OK calls AddResult and then
 * closes the form, while Cancel only closes it.
 */
using Eto.Forms;
using Eto.Drawing;
using System;
using System.Collections.Generic;
using Rhino;
using Rhino.Geometry;
using Rhino.UI;
using System.Timers;
using Eto.Serialization.Xaml;
using Rhino.UI.Controls;
using Rhino.UI.Internal.TabPanels;
using System.Linq;
using Eto.Forms.ThemedControls;
using Rhino.DocObjects;
using Slider = Rhino.UI.Controls.Slider;
using Font = Eto.Drawing.Font;

namespace Commands.Commands.FillSrf
{
  class FillSrfDialog : Form
  {
    /// <summary>
    /// Returns null whenever DataContext is not a FillSrfViewModel, so every use of ViewModel in
    /// the constructor has to come after DataContext is assigned.
    /// </summary>
    FillSrfViewModel ViewModel => DataContext as FillSrfViewModel;

    public FillSrfPreview Preview { get; private set; }

    public GButtonView GButtons { get; private set; }

    /// <summary>
    /// Repaints the form and all its children, so controls redraw in the new state when Enabled
    /// changes through the UIEnabled binding.
    /// </summary>
    protected override void OnEnabledChanged(EventArgs e)
    {
      Invalidate(true);
    }

    /// <summary>
    /// Compares the mouse position, converted to an Eto point, with the form's Bounds rectangle.
    /// </summary>
    private bool MouseInsideForm()
    {
      var mousePosition = Mouse.Position;
      return Bounds.Contains(mousePosition.ToEtoPoint());
    }

    public FillSrfDialog(FillSrfViewModel viewModel)
    {
      Title = LOC.STR("FillSrf");
      // DataContext is assigned before any BindDataContext call or ViewModel read below, because
      // those read it when they run.
      DataContext = viewModel;

      GButtons = new GButtonView(viewModel);

      Preview = new FillSrfPreview(viewModel);
      Preview.Enabled = true;

      // OneWay bindings let the view model show, hide, enable or disable the whole form; changing
      // these on the form is not written back.
      this.BindDataContext(f => f.Visible, (FillSrfViewModel vm) => vm.UIVisible, DualBindingMode.OneWay);
      this.BindDataContext(f => f.Enabled, (FillSrfViewModel vm) => vm.UIEnabled, DualBindingMode.OneWay);

      Resizable = false;

      AutoSize = true;

      Maximizable = false;
      Minimizable = false;

      Padding = RhinoLayout.Padding(RhinoLayout.PaddingType.Medium);

      // After the labels, the lambdas give the select action, the clear action (called with true),
      // the object count to show and a predicate that is true when selection is not possible. For
      // the starting surface the count is 1 when InputSurface is set and 0 when it is null.
      var constraintsEdit = new MultiButton(new[] { LOC.STR("Constraints"), LOC.STR("Add / Remove"), LOC.STR("Clear") }, viewModel, () => viewModel.SelectCurves(), () => { viewModel.ClearConstraints(true); }, () => viewModel.GetObjectCount(), () => !viewModel.CanSelect);
      MultiButton surfaceButton = new MultiButton(new[] { LOC.STR("Starting surface"), LOC.STR("Add / Remove"), LOC.STR("Clear") }, viewModel, () => viewModel.SelectInputSurface(), () => { viewModel.ClearInputSurface(true); }, () => viewModel.InputSurface != null ? 1 : 0, () => !viewModel.CanSelectSurf)
      {
        Width = 150
      };

      Button ok = new Button { Text = LOC.STR("OK") };
      Button cancel = new Button { Text = LOC.STR("Cancel") };

      ok.Click += (object sender, EventArgs args) =>
      {
        // AddResult runs before Close, while the form and its view model are still live.
        ViewModel.AddResult();
        Close();
      };

      cancel.Click += (object sender, EventArgs args) =>
      {
        Close();
      };

      // OK stays disabled until the view model reports at least one constraint through
      // HasConstraints.
      ok.BindDataContext(b => b.Enabled, (FillSrfViewModel vm) => vm.HasConstraints, DualBindingMode.OneWay);

      var previewSwitch = new ToggleSwitch()
      {
        DefaultState = ViewModel.Preview,
        DataContext = ViewModel
      };
      previewSwitch.BindDataContext(b => b.IsOn, (FillSrfViewModel vm) => vm.Preview, DualBindingMode.OneWay);


      var allConstraintsLabel = new Label { Text = LOC.STR("Set all"), ToolTip = LOC.STR("Set all edge constraints to the same continuity") };
      var setAllConstraintsToG0 = new Button { Text = "G0", Width = 50, ToolTip = LOC.STR("Set all edge constraints to G0") };
      // Each of the three "set all" buttons does nothing when there are no constraints. Otherwise
      // it applies one continuity to the constraints of BrepEdge component type.
      setAllConstraintsToG0.Click += (sender, args) =>
      {
        if (!ViewModel.HasConstraints)
          return;
        ViewModel.SetConstraintsContinuity(ComponentIndexType.BrepEdge, FillSrfContinuity.G0);
      };
      var setAllConstraintsToG1 = new Button { Text = "G1", Width = 50, ToolTip = LOC.STR("Set all edge constraints to G1") };
      setAllConstraintsToG1.Click += (sender, args) =>
      {
        if (!ViewModel.HasConstraints)
          return;
        ViewModel.SetConstraintsContinuity(ComponentIndexType.BrepEdge, FillSrfContinuity.G1);
      };
      var setAllConstraintsToG2 = new Button { Text = "G2", Width = 50, ToolTip = LOC.STR("Set all edge constraints to G2") };
      setAllConstraintsToG2.Click += (sender, args) =>
      {
        if (!ViewModel.HasConstraints)
          return;
        ViewModel.SetConstraintsContinuity(ComponentIndexType.BrepEdge, FillSrfContinuity.G2);
      };
      var g0Label = new Label { Text = LOC.STR("G0"), TextAlignment = TextAlignment.Center };
      var font = g0Label.Font;
      // Builds a bold copy of the label's default font, and that one copy is shared by all four
      // result labels.
      font = new Font(font.Family, font.Size, FontStyle.Bold, font.FontDecoration);
      g0Label.Font = font;
      // Maps a test result to a color: true gives dark green, false gives red, and null, meaning
      // no result, gives dark gray.
      Func<bool?, Color> isSatisfiedToColor = (bool? v) => { return v.HasValue ? (v.Value ? Colors.DarkGreen : Colors.Red) : Colors.DarkGray; };
      g0Label.BindDataContext(b => b.TextColor, Binding.Property((FillSrfViewModel vm) => vm.G0).Convert(isSatisfiedToColor, null), DualBindingMode.OneWay);
      var g0InternalLabel = new Label { Text = LOC.STR("Int"), TextAlignment = TextAlignment.Center };
      g0InternalLabel.Font = font;
      g0InternalLabel.BindDataContext(b => b.TextColor, Binding.Property((FillSrfViewModel vm) => vm.G0Internal).Convert(isSatisfiedToColor, null), DualBindingMode.OneWay);
      var g1Label = new Label { Text = LOC.STR("G1"), TextAlignment = TextAlignment.Center };
      g1Label.Font = font;
      g1Label.BindDataContext(b => b.TextColor, Binding.Property((FillSrfViewModel vm) => vm.G1).Convert(isSatisfiedToColor, null), DualBindingMode.OneWay);
      var g2Label = new Label { Text = LOC.STR("G2"), TextAlignment = TextAlignment.Center };
      g2Label.Font = font;
      g2Label.BindDataContext(b => b.TextColor, Binding.Property((FillSrfViewModel vm) => vm.G2).Convert(isSatisfiedToColor, null), DualBindingMode.OneWay);

      var stiffnessSlider = new Slider(this, false)
      {
        Decimals = 0,
        Increment = 1,
        ShowSettings = false,
        Height = 20
      };
      // The TwoWay binding keeps the slider and Stiffness in step. The handler below also writes
      // the value once the drag finishes.
      stiffnessSlider.BindDataContext(sl => sl.Value1, (FillSrfViewModel vm) => vm.Stiffness, DualBindingMode.TwoWay);
      // The range is set before the starting value so that the stored stiffness lies inside 0..100
      // when it is assigned.
      stiffnessSlider.SetMinMax(0, 100);
      stiffnessSlider.Value1 = ViewModel.Stiffness;
      stiffnessSlider.PropertyChanged += (s, e) =>
      {
        if (s is Slider slider)
        {
          // Only the "OnEndChanged" notification is handled, so the view model is updated once per
          // drag and not for each move. A null Value1 is skipped, so Stiffness keeps its previous
          // value.
          if (e.PropertyName.Equals("OnEndChanged"))
          {
            if (slider.Value1.HasValue)
              ViewModel.Stiffness = slider.Value1.Value;
          }
        }
      };
      var refineSwitch = new ToggleSwitch() { DefaultState = ViewModel.PerformRefinements };
      refineSwitch.BindDataContext(tg => tg.IsOn, (FillSrfViewModel vm) => vm.PerformRefinements, DualBindingMode.OneWay);

      var trimEndsSwitch = new ToggleSwitch() { DefaultState = ViewModel.TrimEnds };
      trimEndsSwitch.BindDataContext(tg => tg.IsOn, (FillSrfViewModel vm) => vm.TrimEnds, DualBindingMode.OneWay);

      var degreeSlider = new Slider(this, false)
      {
        Decimals = 0,
        Increment = 1,
        ShowSettings = false,
        Height = 20,
      };
      degreeSlider.BindDataContext(sl => sl.Value1, (FillSrfViewModel vm) => vm.Degree, DualBindingMode.TwoWay);
      // Degree can only be edited when there is no starting surface; once InputSurface is set the
      // slider turns disabled.
      degreeSlider.BindDataContext(sl => sl.Enabled, Binding.Property((FillSrfViewModel vm) => vm.InputSurface).Convert((inputSurface) => inputSurface == null, null), DualBindingMode.OneWay);
      // The range 3..5 is set before the stored degree is assigned, so the starting degree sits
      // inside the allowed range.
      degreeSlider.SetMinMax(3, 5);
      degreeSlider.Value1 = ViewModel.Degree;
      degreeSlider.PropertyChanged += (s, e) =>
      {
        if (s is Slider slider)
        {
          if (e.PropertyName.Equals("OnEndChanged"))
          {
            if (slider.Value1.HasValue)
              ViewModel.Degree = slider.Value1.Value;
          }
        }
      };

      // The choices and the selected key are bound by property name strings, DomainChoices and
      // SelectedDomainString. Renaming either property on the view model is not caught at compile
      // time and leaves the drop-down empty or unselected.
      var domainComboBox = new EnumDropDown<RhinoVariationalDomain>
      {
        DataContext = ViewModel
      };
      domainComboBox.BindDataContext<IEnumerable<object>>("DataStore", "DomainChoices", DualBindingMode.OneWay);
      domainComboBox.SelectedKeyBinding.BindDataContext("SelectedDomainString", DualBindingMode.OneWay);

      // The distance tolerance ranges from 0.0000001 to 100. Seven decimal places is exactly
      // enough to show the smallest allowed value.
      var distanceEditor = new NumericUpDownWithUnitParsing(true)
      {
        Value = ViewModel.Tol,
        MaximumDecimalPlaces = 7,
        Increment = 0.001,
        MinValue = 0.0000001,
        MaxValue = 100
      };
      distanceEditor.BindDataContext(s => s.Value, (FillSrfViewModel vm) => vm.Tol, DualBindingMode.OneWay);
      // With ValueChanged mode the editor raises its update as the value changes, not only when
      // editing is committed.
      distanceEditor.ValueUpdateMode = NumericUpDownWithUnitParsingUpdateMode.ValueChanged;

      // The angle tolerance is limited to 0..180 and shown with one decimal, in steps of 0.1.
      var angleEditor = new NumericUpDownWithUnitParsing(true)
      {
        Value = ViewModel.ATol,
        MaximumDecimalPlaces = 1,
        Increment = 0.1,
        MinValue = 0,
        MaxValue = 180
      };
      angleEditor.BindDataContext(s => s.Value, (FillSrfViewModel vm) => vm.ATol, DualBindingMode.OneWay);
      angleEditor.ValueUpdateMode = NumericUpDownWithUnitParsingUpdateMode.ValueChanged;

      var internalEditor = new NumericUpDownWithUnitParsing(true)
      {
        Value = ViewModel.ITol,
        MaximumDecimalPlaces = 7,
        Increment = 0.001,
        MinValue = 0.0000001,
        MaxValue = 100
      };
      internalEditor.BindDataContext(s => s.Value, (FillSrfViewModel vm) => vm.ITol, DualBindingMode.OneWay);
      internalEditor.ValueUpdateMode = NumericUpDownWithUnitParsingUpdateMode.ValueChanged;
      
      var uvSlider = new Slider(this, false)
      {
        Decimals = 0,
        Increment = 5,
        ShowSettings = false,
        Height = 20
      };
      uvSlider.BindDataContext(sl => sl.Value1, (FillSrfViewModel vm) => vm.UVRotation, DualBindingMode.TwoWay);
      uvSlider.BindDataContext(sl => sl.Enabled, Binding.Property((FillSrfViewModel vm) => vm.InputSurface).Convert((inputSurface) => inputSurface == null, null), DualBindingMode.OneWay);
      // The range is set before the stored rotation is assigned, so the slider starts inside 0..90
      // and moves in steps of 5.
      uvSlider.SetMinMax(0, 90);
      uvSlider.Value1 = ViewModel.UVRotation;
      uvSlider.PropertyChanged += (s, e) =>
      {
        if (s is Slider slider)
        {
          // GetValueOrDefault turns a null slider value into 0, so an empty slider resets
          // UVRotation to 0 and is not skipped as it is for stiffness and degree.
          if (e.PropertyName.Equals("OnEndChanged"))
            ViewModel.UVRotation = slider.Value1.GetValueOrDefault();
        }
      };
      // Span counts are whole numbers with a minimum of 1 and no upper limit set here. Like the UV
      // slider, they are disabled while a starting surface is set.
      var numSpansU = new NumericUpDownWithUnitParsing(true)
      {
        Value = ViewModel.SpansU,
        Increment = 1,
        MaximumDecimalPlaces = 0,
        MinValue = 1
      };
      numSpansU.BindDataContext(s => s.Value, (FillSrfViewModel vm) => vm.SpansU, DualBindingMode.OneWay);
      numSpansU.ValueUpdateMode = NumericUpDownWithUnitParsingUpdateMode.ValueChanged;
      numSpansU.BindDataContext(sl => sl.Enabled, Binding.Property((FillSrfViewModel vm) => vm.InputSurface).Convert((inputSurface) => inputSurface == null, null), DualBindingMode.OneWay);

      var numSpansV = new NumericUpDownWithUnitParsing(true)
      {
        Value = ViewModel.SpansV,
        Increment = 1,
        MaximumDecimalPlaces = 0,
        MinValue = 1
      };
      numSpansV.BindDataContext(s => s.Value, (FillSrfViewModel vm) => vm.SpansV, DualBindingMode.OneWay);
      numSpansV.ValueUpdateMode = NumericUpDownWithUnitParsingUpdateMode.ValueChanged;
      numSpansV.BindDataContext(sl => sl.Enabled, Binding.Property((FillSrfViewModel vm) => vm.InputSurface).Convert((inputSurface) => inputSurface == null, null), DualBindingMode.OneWay);

      RhinoLayout.Spacing(RhinoLayout.SpacingType.Tiny);

      var optionsLayout = new DynamicLayout();
      optionsLayout.BeginVertical(spacing: RhinoLayout.Spacing(RhinoLayout.SpacingType.Small));
      // The label sits in the first column, and the three G0/G1/G2 buttons share the second column
      // in a nested row.
      optionsLayout.AddRow(allConstraintsLabel, new TableLayout
      {
        Spacing = RhinoLayout.Spacing(RhinoLayout.SpacingType.Small),
        Rows =
        {
          new TableRow(setAllConstraintsToG0, setAllConstraintsToG1, setAllConstraintsToG2)
        }
      });
      optionsLayout.AddRow(LOC.STR("Stiffness"), stiffnessSlider);
      optionsLayout.AddRow(LOC.STR("Degree"), degreeSlider);
      optionsLayout.AddRow(LOC.STR("Domain"), domainComboBox);
      // Each switch is wrapped in a one-row table with an empty leading cell, and the switch's own
      // cell is not scaled in width.
      optionsLayout.AddRow(LOC.STR("Trim Ends"), new TableLayout { Rows = { new TableRow(null, new TableCell(trimEndsSwitch, false)) } });
      optionsLayout.AddRow(LOC.STR("Refine"), new TableLayout { Rows = { new TableRow(null, new TableCell(refineSwitch, false)) } });
      optionsLayout.AddRow(LOC.STR("Preview"), new TableLayout { Rows = { new TableRow(null, new TableCell(previewSwitch, false)) } });
      optionsLayout.EndVertical();

      // Starts collapsed. It groups the UV rotation and span controls with the starting surface
      // button, because those three controls depend on whether a surface is chosen.
      var uvExpander = new ExpanderHeader
      {
        ContentPanel =
        {
          Content = new TableLayout
          {
            Padding = RhinoLayout.Padding(RhinoLayout.PaddingType.Tiny),
            Spacing = RhinoLayout.Spacing(RhinoLayout.SpacingType.Small),
            Rows =
            {
              new TableLayout
              {
                Spacing = RhinoLayout.Spacing(RhinoLayout.SpacingType.Small),
                Rows =
                {
                  new TableRow(LOC.STR("UV Rotation"), uvSlider),
                  new TableRow(LOC.STR("U Spans"), numSpansU),
                  new TableRow(LOC.STR("V Spans"), numSpansV)
                }
              },
              surfaceButton
            }
          }
        },
        UseLargeText = false,
        Expanded = false,
      };
      uvExpander.SetHeaderContent(LOC.STR("UV control"));

      // Also starts collapsed, so the three tolerance editors stay hidden until the user opens the
      // section.
      var tolerancesExpander = new ExpanderHeader
      {
        ContentPanel =
        {
          Content = new TableLayout
          {
            Spacing = RhinoLayout.Spacing(RhinoLayout.SpacingType.Small),
            Rows =
            {
              new TableRow(LOC.STR("Distance"), distanceEditor),
              new TableRow(LOC.STR("Angle"), angleEditor),
              new TableRow(LOC.STR("Internal"), internalEditor)
            }
          }
        },
        UseLargeText = false,
        Expanded = false,
      };
      tolerancesExpander.SetHeaderContent(LOC.STR("Tolerances"));

      // Rows from top to bottom: constraint selection, options, the UV and tolerance sections, a
      // caption, the four colored result labels, then the OK and Cancel row.
      Content = new TableLayout
      {
        Spacing = RhinoLayout.Spacing(RhinoLayout.SpacingType.Small),
        Rows =
        {
          new TableLayout
          {
            Spacing = RhinoLayout.Spacing(RhinoLayout.SpacingType.Small),
            Rows =
            {
              new TableRow(constraintsEdit)
            }
          },
          optionsLayout,
          new TableRow(uvExpander),
          new TableRow(tolerancesExpander),
          new TableRow(LOC.STR("Constraints test results")),
          new TableRow(new TableCell(new TableLayout
          {
            Rows =
            {
              new TableRow(new TableCell(g0InternalLabel, true), new TableCell(g0Label, true), new TableCell(g1Label, true), new TableCell(g2Label, true))
            }
          })),
          new TableRow(new TableCell(new TableLayout()
          {
            Spacing = RhinoLayout.Spacing(RhinoLayout.SpacingType.Small),
            Rows =
            {
              Rhino.Runtime.HostUtils.RunningOnOSX ?
              new TableRow(null, cancel, ok) :
              new TableRow(null, ok, cancel)
            }
          }))
        }
      };

      Padding = RhinoLayout.Padding(RhinoLayout.PaddingType.Medium);
      // Rhino styling is applied after Content is assigned, so the finished control tree exists
      // when it runs.
      this.UseRhinoStyle();
      // Keeps the window out of the taskbar.
      ShowInTaskbar = false;
    }
  }
}
