/*
 * A floating Rhino window that edits a FillSrfViewModel through data bindings and slider events,
 * and runs a command that builds the fill surface from it. The constructor makes the view model
 * the DataContext, creates a preview that reads the same view model, and lays out selection
 * buttons, the main settings, the status labels and an advanced panel. The Create button hands the
 * view model to the FillSrfAddCommand singleton, runs that command by script and then detaches it
 * again. Closing the window disables the preview first, and OnClosed then disposes the preview and
 * the view model.
 */
using System;
using System.Collections.Generic;
using System.Text;
using Rhino.UI.Controls;
using Eto.Forms;
using Eto.Drawing;
using Rhino.Commands;
using Rhino.Runtime;
using Rhino.UI.GUICreation;
using System.ComponentModel;
using Rhino.Geometry;
using Rhino.Collections;
using Rhino.Input;
using Rhino.ApplicationSettings;
using Rhino.UI.Commands;
using Slider = Rhino.UI.Controls.Slider;

namespace Rhino.UI
{
  class TestFillSrfDialog : FloatingForm
  {
    /// <summary>
    /// Read from DataContext on every access, so it returns null if DataContext is replaced with an
    /// object of another type.
    /// </summary>
    FillSrfViewModel vm => DataContext as FillSrfViewModel;
    public FillSrfPreview Preview { get; private set; }
    public TestFillSrfDialog( FillSrfViewModel viewModel)
    {
      {
        DataContext = viewModel;
        // The preview is built on the same view model the controls edit, and it is enabled at once
        // so geometry shows before any setting is changed.
        Preview = new FillSrfPreview(viewModel);
        Preview.Enabled = true;
        Resizable = false;
        AutoSize = true;
        Padding = RhinoLayout.Padding(RhinoLayout.PaddingType.Medium);

        // Each MultiButton gets a select action, a clear action and a count function. For the
        // starting surface the count is 1 when m_inputSurface is set and 0 otherwise.
        var b_SelectCurves = new MultiButton(LOC.STR("Select curves"), viewModel, () => viewModel.SelectCurves(), () => viewModel.ClearConstraints(true), () => viewModel.GetObjectCount());
        var b_SelectPolyline = new MultiButton(LOC.STR("Select starting surface"), viewModel, () => viewModel.SelectInputSurface(), () => viewModel.ClearInputSurface(true), () => viewModel.m_inputSurface == null ? 0 : 1);
        var b_MatchOutput = new Button { Text = LOC.STR("Create") };
        // Passes the vm property, which is read at click time, so the command gets the current
        // DataContext rather than the constructor argument.
        b_MatchOutput.Click += (sender, args) => OnCreateFillSrf(vm); 

        // Create stays disabled until the view model reports HasConstraints.
        b_MatchOutput.BindDataContext(e => e.Enabled, (FillSrfViewModel d) => d.HasConstraints);

        var tg_Fill = new ToggleSwitch { DefaultState = vm.Preview};
        tg_Fill.DataContext = vm;
        tg_Fill.BindDataContext(b => b.IsOn, (FillSrfViewModel i) => i.Preview);

        Label Vec_G0 = new Label { Text = LOC.STR("G0") };
        Vec_G0.TextAlignment = TextAlignment.Center;
        var font = Vec_G0.Font;
        // A bold copy of the label's default font, shared by all four status labels.
        var newStyle = new Font(font.Family, font.Size, FontStyle.Bold, font.FontDecoration);
        Vec_G0.Font = newStyle;
        // Maps a nullable bool to a colour: null gives dark gray, true gives dark green and false
        // gives red. The G0, Int, G1 and G2 labels colour their text through this.
        Func<bool?, Color> statusColor = v => v == null ? Colors.DarkGray : v.Value ? Colors.DarkGreen : Colors.Red;
        Vec_G0.BindDataContext(b => b.TextColor, Binding.Property((FillSrfViewModel vm) => vm.G0).Convert(statusColor));

        Label Vec_G0Int = new Label { Text = LOC.STR("Int") };
        Vec_G0Int.TextAlignment = TextAlignment.Center;
        Vec_G0Int.Font = newStyle;
        Vec_G0Int.BindDataContext(b => b.TextColor, Binding.Property((FillSrfViewModel vm) => vm.G0Internal).Convert(statusColor));

        Label Vec_G1 = new Label { Text = LOC.STR("G1") };
        Vec_G1.TextAlignment = TextAlignment.Center;
        Vec_G1.Font = newStyle;
        Vec_G1.BindDataContext(b => b.TextColor, Binding.Property((FillSrfViewModel vm) => vm.G1).Convert(statusColor));

        Label Vec_G2 = new Label { Text = LOC.STR("G2") };
        Vec_G2.TextAlignment = TextAlignment.Center;
        Vec_G2.Font = newStyle;
        Vec_G2.BindDataContext(b => b.TextColor, Binding.Property((FillSrfViewModel vm) => vm.G2).Convert(statusColor));

        var sl_Bulge = new Slider(this, false) { Decimals = 0, Increment = 1, ShowSettings = false };                  // create Slider
        sl_Bulge.SetMinMax(0.0, 4.0);
        // Starting at position 4 matches the Flat preset, but nothing is written to the view model
        // until the user releases the slider.
        sl_Bulge.Value1 = 4;

        // Reacts only to "OnEndChanged", so the view model changes once per drag rather than on
        // every move. Each position writes a Bend preset and resets Stretch to 0; for example,
        // position 2 sets Bend to 0.025. A null value falls through to default and changes
        // nothing.
        sl_Bulge.PropertyChanged += (object s, PropertyChangedEventArgs e) =>
        {
          var id = s as Slider;
          if (id != null && e.PropertyName.Equals("OnEndChanged"))
            switch (id.Value1)
            {
              case 0.0: vm.Bend = 1.0; vm.Stretch = 0.0; break;   // None - Bulge value maxes out at 1.0
              case 1.0: vm.Bend = 0.1; vm.Stretch = 0.0; break;    // Basic
              case 2.0: vm.Bend = 0.025; vm.Stretch = 0.0; break;  // Medium
              case 3.0: vm.Bend = 0.001; vm.Stretch = 0.0;  break; // Complex
              case 4.0: vm.Bend = 0.0; vm.Stretch = 0.0; break;   //Flat - Bulge has to be 0.0
              default: break;
            }
        };

        var sl_Refinement = new Slider(this, false) { Decimals = 0, Increment = 1, ShowSettings = false };                  // create Slider
        sl_Refinement.SetMinMax(0.0, 10.0);
        // Position 5 is shown from the start, but vm.Refinements is not touched until the slider
        // is released or the Refine toggle is clicked.
        sl_Refinement.Value1 = 5;
        sl_Refinement.PropertyChanged += (object s, PropertyChangedEventArgs e) =>
        {
          var id = s as Slider;
          if (id != null && e.PropertyName.Equals("OnEndChanged"))
            vm.Refinements = (int)id.Value1.Value;
        };

        // The toggle starts on only when the view model already has at least one refinement.
        var tg_RefineResults = new ToggleSwitch { DefaultState = vm.Refinements> 0 };
        tg_RefineResults.MouseUp += (object s, MouseEventArgs e) =>
        {
            // On: the slider's current count is copied into Refinements. Off: Refinements is set
            // to 0. The slider itself keeps its value, so switching back on restores that count.
            vm.Refinements = tg_RefineResults.IsOn ? (int)sl_Refinement.Value1.Value : 0;
        };

        var sl_Degree = new Slider(this, false) { Decimals = 0, Increment = 1, ShowSettings = false };                  // create Slider
        sl_Degree.SetMinMax(3.0, 5.0);
        // Position 5 is shown from the start, and vm.Degree is only written when the slider is
        // released.
        sl_Degree.Value1 = 5;

        sl_Degree.PropertyChanged += (object s, PropertyChangedEventArgs e) =>
        {
          var id = s as Slider;
          if (id != null && e.PropertyName.Equals("OnEndChanged"))
            vm.Degree = (int)id.Value1.Value;
        };

        var dd_DomainType = new EnumDropDown<RhinoVariationalDomain>();
        dd_DomainType.DataContext = vm;
        // The drop-down items come from DomainChoices. The selection is matched by key through
        // SelectedDomainString.
        dd_DomainType.BindDataContext<IEnumerable<object>>("DataStore", "DomainChoices", DualBindingMode.TwoWay);
        dd_DomainType.SelectedKeyBinding.BindDataContext("SelectedDomainString");

        // Distance tolerance is limited to 0.0000001 to 1.0 with up to 7 decimals, and it is
        // two-way bound to Tol.
        var tx_Tolerance = new NumericUpDownWithUnitParsing(true) { Value = vm.Tol, MaximumDecimalPlaces = 7, Increment = 0.001, MinValue = 0.0000001, MaxValue = 1.0 };
        tx_Tolerance.BindDataContext(s => s.Value, (FillSrfViewModel vm) => vm.Tol);

        // Angle tolerance runs from 0 to 180 with one decimal.
        var tx_A_Tolerance = new NumericUpDownWithUnitParsing(true) { Value = vm.ATol, MaximumDecimalPlaces = 1, Increment = 0.1, MinValue = 0, MaxValue = 180 };
        tx_A_Tolerance.BindDataContext(s => s.Value, (FillSrfViewModel vm) => vm.ATol);

        var tx_I_Tolerance = new NumericUpDownWithUnitParsing(true) { Value = vm.ITol, MaximumDecimalPlaces = 7, Increment = 0.001, MinValue = 0.0000001, MaxValue = 1.0 };
        tx_I_Tolerance.BindDataContext(s => s.Value, (FillSrfViewModel vm) => vm.ITol);

        // This field is bound to Stretch, which is also the row label. The Bulge slider resets
        // Stretch to 0 on release.
        var tx_BulgeValue = new NumericUpDownWithUnitParsing(true) { Value = vm.Stretch, Increment = 0.00001, MaximumDecimalPlaces = 7, MinValue = 0, MaxValue = 1.0};
        tx_BulgeValue.BindDataContext(s => s.Value, (FillSrfViewModel vm) => vm.Stretch);        

        // Bound to Bend, which the Bulge slider presets also overwrite.
        var tx_OrthonalValue = new NumericUpDownWithUnitParsing(true) { Value = vm.Bend, Increment = 0.01, MaximumDecimalPlaces = 5, MinValue = 0, MaxValue = 1.0, };
        tx_OrthonalValue.BindDataContext(s => s.Value, (FillSrfViewModel vm) => vm.Bend);

        var tx_RocValue = new NumericUpDownWithUnitParsing(true) { Value = vm.ROCBend, Increment = 0.01, MaximumDecimalPlaces = 5, MinValue = 0.0, MaxValue = 1.0 };
        tx_RocValue.BindDataContext(s => s.Value, (FillSrfViewModel vm) => vm.ROCBend);

        var sl_UVRotation = new Slider(this, false) { Decimals = 0, Increment = 5, ShowSettings = false };                  // create Slider
        sl_UVRotation.SetMinMax(0.0, 90.0);
        // Starts at the view model's value and moves in steps of 5 between 0 and 90.
        sl_UVRotation.Value1 = vm.UVRotation;

        sl_UVRotation.PropertyChanged += (object s, PropertyChangedEventArgs e) =>
        {
          var id = s as Slider;
          if (id != null && e.PropertyName.Equals("OnEndChanged"))
            vm.UVRotation = id.Value1.GetValueOrDefault();
        };

        // U and V degrees are limited to 3 to 5, the same range as the Degree slider.
        var nup_DegreeU = new NumericUpDownWithUnitParsing(true) { Value = vm.DegreeU, Increment = 1.0, MaximumDecimalPlaces = 0, MinValue = 3.0, MaxValue = 5.0 };
        nup_DegreeU.BindDataContext(s => s.Value, (FillSrfViewModel vm) => vm.DegreeU);

        var nup_DegreeV = new NumericUpDownWithUnitParsing(true) { Value = vm.DegreeV, Increment = 1.0, MaximumDecimalPlaces = 0, MinValue = 3.0, MaxValue = 5.0 };
        nup_DegreeV.BindDataContext(s => s.Value, (FillSrfViewModel vm) => vm.DegreeV);

        // Spans have a minimum of 1 and no maximum.
        var nup_SpansU = new NumericUpDownWithUnitParsing(true) { Value = vm.SpansU, Increment = 1.0, MaximumDecimalPlaces = 0, MinValue = 1.0 };
        nup_SpansU.BindDataContext(s => s.Value, (FillSrfViewModel vm) => vm.SpansU);

        var nup_SpansV = new NumericUpDownWithUnitParsing(true) { Value = vm.SpansV, Increment = 1.0, MaximumDecimalPlaces = 0, MinValue = 1.0 };
        nup_SpansV.BindDataContext(s => s.Value, (FillSrfViewModel vm) => vm.SpansV);

        var selectionLayout = new TableLayout
        {
          Spacing = RhinoLayout.Spacing(RhinoLayout.SpacingType.Small),
          Rows =
          {
            new TableRow(b_SelectCurves),
            new TableRow(b_SelectPolyline),
          }
        };

        var advancedSettings = new TableLayout
        {
          Rows =
          {
            new TableRow(LOC.STR("Stretch"), tx_BulgeValue),
            new TableRow(LOC.STR("Bend"), tx_OrthonalValue),
            new TableRow(LOC.STR("ROC Bend"), tx_RocValue),
            new TableRow(LOC.STR("UV Rotation"), sl_UVRotation),
            new TableRow(LOC.STR("FillType"), dd_DomainType),
            new TableRow(LOC.STR("Refinements"), sl_Refinement),
            new TableRow(LOC.STR("U Degree"), nup_DegreeU),
            new TableRow(LOC.STR("V Degree"), nup_DegreeV),
            new TableRow(LOC.STR("U Spans"), nup_SpansU),
            new TableRow(LOC.STR("V Spans"), nup_SpansV),
            new TableRow(LOC.STR("Tolerances"), null),
            new TableRow(LOC.STR("Distance"), tx_Tolerance),
            new TableRow(LOC.STR("Angle"), tx_A_Tolerance),
            new TableRow(LOC.STR("Internal"), tx_I_Tolerance),
          },
          Spacing = RhinoLayout.Spacing(RhinoLayout.SpacingType.Small)
        };

        // The advanced panel starts collapsed.
        var b_Advanced = new ExpanderHeader { ContentPanel = { Content = advancedSettings }, UseLargeText = false, Expanded = false };
        b_Advanced.SetHeaderContent(LOC.STR("Advanced Settings"));
        var generalSettingsInput = new DynamicLayout();
        generalSettingsInput.BeginVertical(null, RhinoLayout.Spacing(RhinoLayout.SpacingType.Small));
        generalSettingsInput.AddRow(LOC.STR("Bulge"), sl_Bulge);
        generalSettingsInput.AddRow(LOC.STR("Degree"), sl_Degree);
        // Wrapping the toggle in a table with an empty trailing cell keeps it at its natural width
        // instead of letting it stretch.
        generalSettingsInput.AddRow(LOC.STR("Refine"), new TableLayout { Rows = { new TableRow(new TableCell(tg_RefineResults), null) } });
        generalSettingsInput.AddRow(LOC.STR("Preview"), new TableLayout { Rows = { new TableRow(new TableCell(tg_Fill), null) } });
        generalSettingsInput.EndVertical();
        generalSettingsInput.BeginVertical(RhinoLayout.Padding(RhinoLayout.PaddingType.Large), RhinoLayout.Spacing(RhinoLayout.SpacingType.Small));
        generalSettingsInput.BeginHorizontal();
        // The four status labels sit in one row, and each is added with horizontal scaling so they
        // share the width equally.
        generalSettingsInput.Add(Vec_G0Int, true);
        generalSettingsInput.Add(Vec_G0, true);
        generalSettingsInput.Add(Vec_G1, true);
        generalSettingsInput.Add(Vec_G2, true);
        generalSettingsInput.EndHorizontal();
        generalSettingsInput.EndVertical();
        generalSettingsInput.AddRow(b_MatchOutput);

        var uiLayout = new TableLayout
        {
          Spacing = RhinoLayout.Spacing(RhinoLayout.SpacingType.Small),
          Rows =
          {
            selectionLayout,
            generalSettingsInput,
            b_Advanced
          }
        };
        

        Padding = RhinoLayout.Padding(RhinoLayout.PaddingType.Medium);
        Content = uiLayout;
      }
      this.UseRhinoStyle();
      ShowInTaskbar = false;
    }

    protected override void OnClosed(EventArgs e)
    {
      // The preview is disabled before it is disposed.
      Preview.Enabled = false;
      Preview.Dispose();
      // The document is read before the view model is disposed, because it is reached through the
      // view model, and it is then redrawn so views repaint without the preview.
      var doc = vm?.Document;
      vm.Dispose();
      doc?.Views.Redraw();
    }

    void OnCreateFillSrf(FillSrfViewModel vm)
    {
      // We need a Type instance to easily run the command
      FillSrfAddCommand instance = FillSrfAddCommand.Instance;
      // this is the shared object between our command code and the dialog
      instance.ViewModel = vm;
      // This avoids messing with the command history for the user
      uint rsn = vm.Document.RuntimeSerialNumber;
      // Recent-command tracking is switched off only for this single script run, and it is
      // switched back on right after, whatever RunScript returns.
      UnsafeNativeMethods.RHC_EnableMruCommandList(rsn, false);
      // Run the command, esentially _MyCommandEnglishName, bypassing the dialog and version handling
      bool rc = RhinoApp.RunScript(rsn, "_" + instance.EnglishName, null, false);
      // Enable history
      UnsafeNativeMethods.RHC_EnableMruCommandList(rsn, true);
      // nullify the viewmodel on the command, avoiding memory leaks and fully reseting it for more command runs
      instance.ViewModel = null;
    }

    public override void Close()
    {
      // Stops the preview before the base close starts the closing sequence.
      Preview.Enabled = false;
      base.Close();
    }

    protected override void OnClosing(CancelEventArgs e)
    {
      // Disables the preview before the window closes. The "!" script sent next is meant to stop a
      // command started from this dialog that may still be waiting in Rhino.
      Preview.Enabled = false;
      RhinoApp.RunScript("!", false);
      base.OnClosing(e);
    }
  }
}
