/*
 * Shows a modal Eto dialog for creating or editing a Rhino page layout, and passes values to and
 * from its caller through a NamedParametersEventArgs bag. ShowLayoutDialog reads a document serial
 * number and optional page settings from the bag. It converts millimetre sizes into the view
 * model's unit system, shows the dialog, and on success writes the edited values back in
 * millimetres. The constructor builds the controls and binds each one to a NewLayoutViewModel
 * property through DataContext, so the bindings resolve only after ShowLayoutDialog assigns the
 * view model. Edit mode changes the title and help page, and it leaves out the initial detail,
 * detail spacing and copies rows.
 */
using Eto.Drawing;
using Eto.Forms;
using Rhino;
using Rhino.UI;
using Rhino.Runtime;
using Rhino.Commands;
using Rhino.UI.Controls;
using Rhino.UI.DialogPanels;
using Rhino.UI.Forms;
using Commands.ViewModels;

namespace Commands.UI
{
  class NewLayoutDialog : CommandDialog
  {
    public static void ShowLayoutDialog(object sender, NamedParametersEventArgs args)
    {
      // The result is preset to Failure so that an early return leaves the caller with Failure,
      // for example when "doc" is absent or names no open document.
      args.Set("result", (int)Result.Failure);

      if (!args.TryGetInt("doc", out int documentId))
        return;

      var doc = RhinoDoc.FromRuntimeSerialNumber((uint)documentId);
      if (doc == null) return;

      bool editMode = false;

      // The view model is seeded with the number of page views the document already has.
      var vm = new NewLayoutViewModel(doc.Views.GetPageViews().Length);
      if (args.TryGetInt("detailLayoutIndex", out var detailIndex))
        vm.SelectedDetailIndex = detailIndex;
      // Width is applied only when both width and height are present, and one of them alone is
      // ignored. Values arrive in millimetres and are scaled into the view model's current unit.
      // For inches the scale is 1/25.4, so 297 mm becomes about 11.69.
      if (args.TryGetDouble("pageWidthMM", out var pageWidth) && args.TryGetDouble("pageHeightMM", out var pageHeight))
      {
        const UnitSystem documentUnitSystem = UnitSystem.Millimeters;
        var scale = RhinoMath.UnitScale(documentUnitSystem, vm.UnitSystem);
        vm.Height = pageHeight * scale;
        vm.Width = pageWidth * scale;
        // Orientation is derived from the millimetre inputs, and equal width and height give
        // landscape.
        vm.Portrait = pageHeight > pageWidth;
      }
      // The page unit system is applied after the size is set, so the size above was scaled to
      // whatever unit the view model held before this call.
      vm.SetUnitSystem(doc.PageUnitSystem);
      // If "editMode" is missing, editMode is reset to false explicitly.
      if (!args.TryGetBool("editMode", out editMode))
        editMode = false;
      if (args.TryGetString("printerName", out var printerName))
        vm.SelectedPrinterName = printerName;
      if (args.TryGetString("name", out var name)) 
        vm.Name = name;
      if(args.TryGetInt("layoutCopies", out var layoutCopies)) 
        vm.Copies = layoutCopies;

      // This scale is computed after SetUnitSystem, so it can differ from the one used for the
      // page size. For example, 10 mm becomes 1 when the page unit is centimetres.
      if (args.TryGetDouble("detailSpacingMM", out var detailSpacing))
      {
        vm.UpdateMaxDetailScaling();
        const UnitSystem documentUnitSystem = UnitSystem.Millimeters;
        var scale = RhinoMath.UnitScale(documentUnitSystem, vm.UnitSystem);
        vm.DetailSpacing = detailSpacing * scale;
      }

      // editMode is fixed at construction, while the view model is attached afterwards through
      // DataContext so the bindings set up in the constructor pick it up.
      var dlg = new NewLayoutDialog(editMode)
      {
        DataContext = vm
      };
      // The dialog's Rhino Result is stored as an int, replacing the preset Failure.
      var result = dlg.ShowModal(RhinoEtoApp.MainWindow);
      args.Set("result", (int)result);
      // Edited values are written back only on Success, so on cancel the bag keeps the input
      // values plus the result.
      if(result == Result.Success)
      {
        args.Set("name", vm.Name);
        args.Set("detailLayoutIndex", vm.SelectedDetailIndex);
        const UnitSystem documentUnitSystem = UnitSystem.Millimeters;
        // The scale now runs the other way, from the view model's unit to millimetres. With inches
        // it is 25.4, so a width of 11 is returned as 279.4.
        var scale = RhinoMath.UnitScale(vm.UnitSystem, documentUnitSystem);
        args.Set("pageWidthMM", scale * vm.Width);
        args.Set("pageHeightMM", scale * vm.Height);
        args.Set("printerName", vm.SelectedPrinterName);
        args.Set("layoutCopies", vm.Copies);
        args.Set("detailSpacingMM", scale * vm.DetailSpacing);
      }
    }

    public NewLayoutDialog(bool editMode)
      : base()
    {
      // The title and help topic both depend on editMode, and each localized string is looked up
      // by its numeric id.
      Title = editMode ? Localization.LocalizeString("Edit Layout", 1891) : Localization.LocalizeString("New Layout", 1589);
      Resizable = false;
      ShowHelpButton = true;
      HelpButtonClick += (_, _) =>
      {
        RhinoHelp.Show(editMode ? "commands/layoutproperties.htm":"commands/layout.htm");
      };

      var nameLabel = new Label { Text = Localization.LocalizeString("Name", 1590), TextAlignment = TextAlignment.Left, VerticalAlignment = VerticalAlignment.Center };
      var initialDetailLabel = new Label { Text = Localization.LocalizeString("Initial detail count", 1591), TextAlignment = TextAlignment.Left, VerticalAlignment = VerticalAlignment.Center };
      var printerLabel = new Label { Text = Localization.LocalizeString("Printers", 1592), TextAlignment = TextAlignment.Left, VerticalAlignment = VerticalAlignment.Center };
      var sizeLabel = new Label { Text = Localization.LocalizeString("Size", 1593), TextAlignment = TextAlignment.Left, VerticalAlignment = VerticalAlignment.Center };
      var widthLabel = new Label { Text = Localization.LocalizeString("Width", 1594), TextAlignment = TextAlignment.Left, VerticalAlignment = VerticalAlignment.Center };
      var heightLabel = new Label { Text = Localization.LocalizeString("Height", 2486), TextAlignment = TextAlignment.Left, VerticalAlignment = VerticalAlignment.Center };
      // Two labels show the same SizeLabel text. The second one sits next to the detail spacing
      // box and is enabled together with it.
      var sizeDimensionsLabel = new Label { TextAlignment = TextAlignment.Left, VerticalAlignment = VerticalAlignment.Center };
      var sizeDimensionsLabel2 = new Label { TextAlignment = TextAlignment.Left, VerticalAlignment = VerticalAlignment.Center };
      var copiesLabel = new Label { Text = Localization.LocalizeString("Copies", 2504), TextAlignment = TextAlignment.Left, VerticalAlignment = VerticalAlignment.Center };
      var detailSpacingLabel = new Label { Text = Localization.LocalizeString("Detail spacing", 2505), TextAlignment = TextAlignment.Left, VerticalAlignment = VerticalAlignment.Center };

      sizeDimensionsLabel.BindDataContext(c => c.Text, (NewLayoutViewModel m) => m.SizeLabel);
      sizeDimensionsLabel2.BindDataContext(c => c.Text, (NewLayoutViewModel m) => m.SizeLabel);
      var nameTextBox = new TextBox();
      nameTextBox.BindDataContext(c => c.Text, (NewLayoutViewModel m) => m.Name);
      var initialDetailCombo = new DropDown();
      initialDetailCombo.BindDataContext(c => c.DataStore, (NewLayoutViewModel m) => m.DetailLayout);
      initialDetailCombo.BindDataContext(c => c.SelectedIndex, (NewLayoutViewModel m) => m.SelectedDetailIndex);
      var printerCombo = new DropDown();
      printerCombo.BindDataContext(c => c.DataStore, (NewLayoutViewModel m) => m.Printers);
      // The caller sets the printer by name through SelectedPrinterName, while this dropdown binds
      // the selection by index.
      printerCombo.BindDataContext(c => c.SelectedIndex, (NewLayoutViewModel m) => m.SelectedPrinterIndex);
  
      var sizeTypeCombo = new DropDown { Width = 168 };
      sizeTypeCombo.BindDataContext(c => c.DataStore, (NewLayoutViewModel m) => m.PageSizeNames);
      sizeTypeCombo.BindDataContext(c => c.SelectedIndex, (NewLayoutViewModel m) => m.SelectedSizeIndex);

      var manageButton = new Button{ Text = Localization.LocalizeString("Manage...", 4947), ToolTip = Localization.LocalizeString("Manage custom page collection", 4948) };
      // The view model is read from DataContext at click time, so a click does nothing when no
      // NewLayoutViewModel is attached.
      manageButton.Click += (_, _) =>
      {
        (DataContext as NewLayoutViewModel)?.OpenManageCustomSheetSizes();
      };
      // The Manage button is shown only while IsRhinoPdf is true.
      manageButton.BindDataContext(c => c.Visible, (NewLayoutViewModel m) => m.IsRhinoPdf);
  
      
      var portraitRadio = new RadioButton { Text = Localization.LocalizeString("Portrait", 1595), Checked = true };
      portraitRadio.BindDataContext(c => c.Checked, (NewLayoutViewModel m) => m.Portrait);
      // Passing portraitRadio makes both radio buttons one group, so checking Landscape unchecks
      // Portrait, and Portrait's binding then updates the view model.
      var landscapeRadio = new RadioButton(portraitRadio) { Text = Localization.LocalizeString("Landscape", 1596) };
      landscapeRadio.BindDataContext(c => c.Checked, (NewLayoutViewModel m) => !m.Portrait);
      // Width and height cannot go below zero and show three decimals.
      var widthNumeric = new NumericUpDownWithUnitParsing(true) { MinValue = 0, DecimalPlaces=3 };
      widthNumeric.BindDataContext(c => c.Value, (NewLayoutViewModel m) => m.Width);
      var heightNumeric = new NumericUpDownWithUnitParsing(true) { MinValue = 0, DecimalPlaces=3 };
      heightNumeric.BindDataContext(c => c.Value, (NewLayoutViewModel m) => m.Height);

      var measurementUnitCombo = new DropDown();
      measurementUnitCombo.BindDataContext(c => c.DataStore, (NewLayoutViewModel m) => m.UnitSelectionList);
      measurementUnitCombo.BindDataContext(c => c.SelectedIndex, (NewLayoutViewModel m) => m.SelectedUnitIndex);

      // Copies are whole numbers from 1 to NewLayoutViewModel.MaxCopies.
      var copiesNumeric = new NumericUpDownWithUnitParsing(true) { MinValue = 1, MaxValue = NewLayoutViewModel.MaxCopies, DecimalPlaces = 0 };
      copiesNumeric.BindDataContext(c => c.Value, (NewLayoutViewModel m) => m.Copies);
      var detailSpacingNumeric = new NumericUpDownWithUnitParsing(true) { MinValue = 0, DecimalPlaces = 2, Increment = .1 };
      // The upper limit of the spacing box follows MaxDetailSpacing, and the spacing box, its
      // label and the size label beside it enable together through SpacingEnabled.
      detailSpacingNumeric.BindDataContext(c => c.MaxValue, (NewLayoutViewModel m) => m.MaxDetailSpacing);
      detailSpacingNumeric.BindDataContext(c => c.Value, (NewLayoutViewModel m) => m.DetailSpacing);
      detailSpacingLabel.BindDataContext(c => c.Enabled, (NewLayoutViewModel m) => m.SpacingEnabled);
      detailSpacingNumeric.BindDataContext(c => c.Enabled, (NewLayoutViewModel m) => m.SpacingEnabled);
      sizeDimensionsLabel2.BindDataContext(c => c.Enabled, (NewLayoutViewModel m) => m.SpacingEnabled);

      const int spacing = 8;
      // The same 8-pixel spacing is reused by the nested tables so that their gaps match the outer
      // grid.
      var layout = new TableLayout { Spacing = new Size(spacing, spacing) };
      {
        // An empty cell that scales takes the spare width, so each dropdown keeps its natural size
        // instead of stretching.
        var detailDropDownTable = new TableLayout { Rows = {
                                new TableRow(new TableCell(initialDetailCombo), new TableCell(null, true)),
                              } };
        var printerDropDownTable = new TableLayout { Rows = {
                                new TableRow(new TableCell(printerCombo), new TableCell(null, true)),
                              } };
        // In this table the size combo stretches and the Manage button keeps its natural width.
        var sizeTypeButtonTable = new TableLayout
                              {
                                Rows = { new TableRow(new TableCell(sizeTypeCombo, true), new TableCell(manageButton)), },
                                Spacing = new Size(6, 0)
                              };
        var numericTable = new TableLayout
                           {
                             Rows =
                             {
                               new TableRow
                               {
                                 Cells =
                                 {
                                   widthNumeric,
                                   new TableCell(measurementUnitCombo, true)
                                 }
                               }
                             },
                             Spacing = new Size(spacing, spacing)
                           };
        var heightTable = new TableLayout
                             {
                               Rows =
                               {
                                 new TableRow(
                                   new TableCell(heightNumeric),
                                   new TableCell(sizeDimensionsLabel))
                               },
                               Spacing = new Size(spacing, spacing)
                             };

        layout.Rows.Add(new TableRow(new TableCell(nameLabel), new TableCell(nameTextBox, true)));
        // The initial detail count is offered only when creating a layout.
        if (!editMode)
          layout.Rows.Add(new TableRow(new TableCell(initialDetailLabel), new TableCell(detailDropDownTable)));
        layout.Rows.Add(new TableRow(new TableCell(printerLabel), new TableCell(printerDropDownTable)));
        layout.Rows.Add(new TableRow(new TableCell(sizeLabel), new TableCell(sizeTypeButtonTable)));
        {
          var orientationLabel = new Label { Text = Localization.LocalizeString("Orientation", 2506), VerticalAlignment = VerticalAlignment.Center };

          layout.Rows.Add(new TableRow(new TableCell(orientationLabel), new TableCell(portraitRadio, true)));
          // An empty first cell places Landscape directly under Portrait in the value column.
          layout.Rows.Add(new TableRow(new TableCell(null), new TableCell(landscapeRadio, true)));
        }

        layout.Rows.Add(new TableRow(new TableCell(widthLabel), new TableCell(numericTable)));
        layout.Rows.Add(new TableRow(new TableCell(heightLabel), new TableCell(heightTable)));
        // Detail spacing and copies rows appear only for a new layout, although ShowLayoutDialog
        // writes their values back in both modes.
        if (!editMode)
        {
          layout.Rows.Add(new TableRow(detailSpacingLabel,
                                       new TableCell(
                                         new TableLayout(new TableRow(detailSpacingNumeric, sizeDimensionsLabel2))
                                         { Spacing = new Size(spacing, spacing) })));
          layout.Rows.Add(new TableRow(copiesLabel, new TableCell(new TableLayout(new TableRow(copiesNumeric, null))
                                                                  { Spacing = new Size(spacing, spacing) })));
        }
        // A final empty row that scales in height takes the extra vertical space, so the rows
        // above stay packed at the top.
        layout.Rows.Add(new TableRow(new TableCell(null)) { ScaleHeight = true });
      }
      Content = layout;
    }
  }
}
