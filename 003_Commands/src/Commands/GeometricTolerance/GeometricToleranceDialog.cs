/*
 * Builds a dialog whose controls edit a view model describing two stacked rows of tolerance
 * settings plus a projected-zone height and a datum identifier. The constructor stores the view
 * model as the DataContext, then CreateUi builds the layout. The top section is one row of six
 * column groups: a symbol column, two tolerance columns and three datum columns. Each column has a
 * heading over two rows of controls: the upper row is bound to PrimaryControlFrame and the lower
 * to SecondaryControlFrame. Below a blank spacer row sits a separate grid for the height and
 * datum-identifier fields. All bindings go through BindDataContext, so they read and write the
 * view model given here.
 */
using Eto.Drawing;
using Eto.Forms;
using Rhino.UI;
using Rhino.UI.Controls;
using Rhino.UI.Forms;

namespace Commands.Commands.GeometricTolerance
{
  class GeometricToleranceDialog : CommandDialog
  {
    public GeometricToleranceDialog(GeometricToleranceViewModel viewModel)
    {
      Title = Localization.LocalizeString("Geometric Tolerance", 2798);

      // The DataContext is assigned before CreateUi runs, so every control built there is bound
      // against this same instance.
      DataContext = ViewModel = viewModel;
      CreateUi();
    }

    /// <summary>
    /// The setter only replaces this property; it does not touch DataContext, so assigning a new
    /// view model later leaves the controls bound to the old one.
    /// </summary>
    public GeometricToleranceViewModel ViewModel { get; set; }

    /// <summary>
    /// The underlying numbers are shown to the user: the tolerance and datum headings format
    /// (int)group, so Tertiary yields "Datum 3".
    /// </summary>
    enum Group
    {
      Primary = 1,
      Secondary = 2,
      Tertiary = 3
    }

    /// <summary>
    /// A new square size is returned on each access and shared by all symbol and condition buttons.
    /// </summary>
    static Size ButtonSize => new Size(24, 24);

    void CreateUi()
    {
      var row = new TableRow();
      row.Cells.Add(CreateCharacteristiclGroup());
      row.Cells.Add(CreateToleranceGroup(Group.Primary));
      row.Cells.Add(CreateToleranceGroup(Group.Secondary));
      row.Cells.Add(CreateDatumGroup(Group.Primary));
      row.Cells.Add(CreateDatumGroup(Group.Secondary));
      row.Cells.Add(CreateDatumGroup(Group.Tertiary));

      // Columns are spaced horizontally by four times the width of the "None" spacing, with no
      // vertical spacing.
      var innerLayout = new TableLayout { Spacing = new Size(4 * RhinoLayout.Spacing(RhinoLayout.SpacingType.None).Width, 0) };
      // This trailing empty cell follows the six groups. Eto scales the last column by default, so
      // extra width goes to this cell instead of stretching the last datum column.
      row.Cells.Add(null);
      innerLayout.Rows.Add(row);

      var layout = new RhinoTableLayout(RhinoLayout.PaddingType.Dialog, RhinoLayout.SpacingType.None);
      layout.Rows.Add(innerLayout);
      // This row has empty text and only adds vertical space between the column groups and the
      // height grid.
      layout.Rows.Add(new TableRow(""));
      layout.Rows.Add(CreateHeightGroup());
      Content = layout;
    }

    /// <summary>
    /// Stacks a heading label above the given content with no spacing, giving each column the same
    /// look.
    /// </summary>
    static Control ColumnGroup(string heading, Control content)
    {
      var table = new TableLayout { Spacing = RhinoLayout.Spacing(RhinoLayout.SpacingType.None) };
      table.Rows.Add(new Label { Text = heading });
      table.Rows.Add(content);

      return table;
    }

    /// <summary>
    /// Creates two characteristic buttons. The upper one edits the primary frame's characteristic
    /// symbol and the lower one edits the secondary frame's.
    /// </summary>
    Control CreateCharacteristiclGroup()
    {
      var symbolButton = new CharacteristicButton
      {
        Size = ButtonSize
      };
      symbolButton.BindDataContext(c => c.Symbol, (GeometricToleranceViewModel m) => m.PrimaryControlFrame.Characteristic.Symbol);
      var altSymbolButton = new CharacteristicButton
      {
        Size = ButtonSize
      };
      altSymbolButton.BindDataContext(c => c.Symbol, (GeometricToleranceViewModel m) => m.SecondaryControlFrame.Characteristic.Symbol);

      var layout = new RhinoTableLayout(RhinoLayout.PaddingType.None);
      layout.Rows.Add(new TableRow(symbolButton));
      layout.Rows.Add(new TableRow(altSymbolButton));

      return ColumnGroup(Localization.LocalizeString("Symbol", 2799), layout);
    }

    /// <summary>
    /// Creates both rows of a tolerance column: a diameter button, a numeric value box and a
    /// condition button. The switch only decides which tolerance, first or second, the controls are
    /// bound to.
    /// </summary>
    Control CreateToleranceGroup(Group group)
    {
      var symbolButton = new DiameterButton
      {
        Size = ButtonSize
      };
      var valueTextBox = new NumericTextBox
      {
        Width = 50,
        ToolTip = Localization.LocalizeString("Tolerance value", 2800)
      };
      var conditionButton = new ConditionButton
      {
        Size = ButtonSize
      };

      var altSymbolButton = new DiameterButton
      {
        Size = ButtonSize
      };
      var altValueTextBox = new NumericTextBox
      {
        Width = 50,
        ToolTip = Localization.LocalizeString("Tolerance value", 2801)
      };
      var altConditionButton = new ConditionButton
      {
        Size = ButtonSize
      };

      // Only Primary and Secondary are handled. Any other value, including Tertiary, returns null
      // before a layout is made, so CreateUi only calls this with the first two.
      switch (group)
      {
        case Group.Primary:
          symbolButton.BindDataContext(c => c.Symbol, (GeometricToleranceViewModel m) => m.PrimaryControlFrame.PrimaryTolerance.Diameter);
          valueTextBox.BindDataContext(c => c.Text, (GeometricToleranceViewModel m) => m.PrimaryControlFrame.PrimaryTolerance.Tolerance);
          conditionButton.BindDataContext(c => c.Symbol, (GeometricToleranceViewModel m) => m.PrimaryControlFrame.PrimaryTolerance.Condition);

          altSymbolButton.BindDataContext(c => c.Symbol, (GeometricToleranceViewModel m) => m.SecondaryControlFrame.PrimaryTolerance.Diameter);
          altValueTextBox.BindDataContext(c => c.Text, (GeometricToleranceViewModel m) => m.SecondaryControlFrame.PrimaryTolerance.Tolerance);
          altConditionButton.BindDataContext(c => c.Symbol, (GeometricToleranceViewModel m) => m.SecondaryControlFrame.PrimaryTolerance.Condition);
          break;

        case Group.Secondary:
          symbolButton.BindDataContext(c => c.Symbol, (GeometricToleranceViewModel m) => m.PrimaryControlFrame.SecondaryTolerance.Diameter);
          valueTextBox.BindDataContext(c => c.Text, (GeometricToleranceViewModel m) => m.PrimaryControlFrame.SecondaryTolerance.Tolerance);
          conditionButton.BindDataContext(c => c.Symbol, (GeometricToleranceViewModel m) => m.PrimaryControlFrame.SecondaryTolerance.Condition);

          altSymbolButton.BindDataContext(c => c.Symbol, (GeometricToleranceViewModel m) => m.SecondaryControlFrame.SecondaryTolerance.Diameter);
          altValueTextBox.BindDataContext(c => c.Text, (GeometricToleranceViewModel m) => m.SecondaryControlFrame.SecondaryTolerance.Tolerance);
          altConditionButton.BindDataContext(c => c.Symbol, (GeometricToleranceViewModel m) => m.SecondaryControlFrame.SecondaryTolerance.Condition);
          break;

        default:
          return null;
      }

      var layout = new RhinoTableLayout(RhinoLayout.PaddingType.None);
      layout.Rows.Add(new TableRow(symbolButton, valueTextBox, conditionButton));
      layout.Rows.Add(new TableRow(altSymbolButton, altValueTextBox, altConditionButton));

      // Group.Secondary gives the heading "Tolerance 2", from the localized format string with the
      // group's number.
      return ColumnGroup(string.Format(Localization.LocalizeString("Tolerance {0}", 2802), (int)group), layout);
    }

    /// <summary>
    /// Creates both rows of a datum column, each a reference text box and a condition button, bound
    /// to the first, second or third datum of each frame.
    /// </summary>
    Control CreateDatumGroup(Group group)
    {
      var labelTextBox = new TextBox
      {
        Width = 34,
        ToolTip = Localization.LocalizeString("Datum reference value", 2803)
      };
      var conditionButton = new ConditionButton
      {
        Size = ButtonSize
      };

      var altLabelTextBox = new TextBox
      {
        Width = 34,
        ToolTip = Localization.LocalizeString("Datum reference value", 2804)
      };
      var altConditionButton = new ConditionButton
      {
        Size = ButtonSize
      };

      // There is no default branch. A value outside the enum would still return a layout, but its
      // controls would have no bindings.
      switch (group)
      {
        case Group.Primary:
          labelTextBox.BindDataContext(c => c.Text, (GeometricToleranceViewModel m) => m.PrimaryControlFrame.PrimaryDatum.Reference);
          conditionButton.BindDataContext(c => c.Symbol, (GeometricToleranceViewModel m) => m.PrimaryControlFrame.PrimaryDatum.Condition);

          altLabelTextBox.BindDataContext(c => c.Text, (GeometricToleranceViewModel m) => m.SecondaryControlFrame.PrimaryDatum.Reference);
          altConditionButton.BindDataContext(c => c.Symbol, (GeometricToleranceViewModel m) => m.SecondaryControlFrame.PrimaryDatum.Condition);
          break;

        case Group.Secondary:
          labelTextBox.BindDataContext(c => c.Text, (GeometricToleranceViewModel m) => m.PrimaryControlFrame.SecondaryDatum.Reference);
          conditionButton.BindDataContext(c => c.Symbol, (GeometricToleranceViewModel m) => m.PrimaryControlFrame.SecondaryDatum.Condition);

          altLabelTextBox.BindDataContext(c => c.Text, (GeometricToleranceViewModel m) => m.SecondaryControlFrame.SecondaryDatum.Reference);
          altConditionButton.BindDataContext(c => c.Symbol, (GeometricToleranceViewModel m) => m.SecondaryControlFrame.SecondaryDatum.Condition);
          break;

        case Group.Tertiary:
          labelTextBox.BindDataContext(c => c.Text, (GeometricToleranceViewModel m) => m.PrimaryControlFrame.TertiaryDatum.Reference);
          conditionButton.BindDataContext(c => c.Symbol, (GeometricToleranceViewModel m) => m.PrimaryControlFrame.TertiaryDatum.Condition);

          altLabelTextBox.BindDataContext(c => c.Text, (GeometricToleranceViewModel m) => m.SecondaryControlFrame.TertiaryDatum.Reference);
          altConditionButton.BindDataContext(c => c.Symbol, (GeometricToleranceViewModel m) => m.SecondaryControlFrame.TertiaryDatum.Condition);
          break;
      }

      var layout = new RhinoTableLayout(RhinoLayout.PaddingType.None);
      layout.Rows.Add(new TableRow(labelTextBox, conditionButton));
      layout.Rows.Add(new TableRow(altLabelTextBox, altConditionButton));

      // The heading number comes from the enum value, so Primary, Secondary and Tertiary give
      // "Datum 1", "Datum 2" and "Datum 3".
      return ColumnGroup(string.Format(Localization.LocalizeString("Datum {0}", 2805), (int)group), layout);
    }

    /// <summary>
    /// Builds a two-row, four-column grid that is placed under the column groups instead of inside
    /// them.
    /// </summary>
    Control CreateHeightGroup()
    {
      var heightLabel = new Label
      {
        Text = Localization.LocalizeString("Height", 326),
        VerticalAlignment = VerticalAlignment.Center
      };
      var heightTextBox = new NumericTextBox
      {
        Width = 50,
        ToolTip = Localization.LocalizeString("Projected tolerance zone value", 2807)
      };
      // The height is edited as text in a numeric box and bound to the projected zone's Height.
      // The neighbouring button edits the zone's symbol.
      heightTextBox.BindDataContext(c => c.Text, (GeometricToleranceViewModel m) => m.ProjectedZone.Height);
      var heightSymbolButton = new ZoneButton
      {
        Size = ButtonSize
      };
      heightSymbolButton.BindDataContext(c => c.Symbol, (GeometricToleranceViewModel m) => m.ProjectedZone.Symbol);
      var datumIdLabel = new Label
      {
        Text = Localization.LocalizeString("Datum identifier", 345),
        VerticalAlignment = VerticalAlignment.Center
      };
      var datumIdTextBox = new TextBox
      {
        Width = 50,
        ToolTip = Localization.LocalizeString("Datum identifying symbol", 2809)
      };
      // The datum identifier is a plain text box bound to the DatumSymbol's Symbol, unlike the
      // numeric height field.
      datumIdTextBox.BindDataContext(c => c.Text, (GeometricToleranceViewModel m) => m.DatumSymbol.Symbol);

      var layout = new RhinoTableLayout(RhinoLayout.PaddingType.None);
      // The empty Labels fill the cells each row does not use, so both rows have four cells and
      // their columns line up.
      layout.Rows.Add(new TableRow(heightLabel, heightTextBox, heightSymbolButton, new Label()));
      layout.Rows.Add(new TableRow(datumIdLabel, datumIdTextBox, new Label(), new Label()));

      return layout;
    }
  }
}
