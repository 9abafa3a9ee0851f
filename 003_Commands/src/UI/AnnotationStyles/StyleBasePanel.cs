using Eto.Forms;
using Rhino.UI.Controls;

namespace Commands.UI.AnnotationStyles
{
  /// <summary>
  /// Base of the annotation style setting panels: the view model is the data context, and the
  /// helpers make the labels, steppers and check boxes the panels lay out.
  /// </summary>
  class StyleBasePanel : Panel
  {
    /// <param name="textEditingStyles">True for panels that edit a style's settings (their
    /// steppers use the document's units); false for panels that only host others.</param>
    protected StyleBasePanel(bool textEditingStyles)
    {
      TextEditingStyles = textEditingStyles;
    }

    protected bool TextEditingStyles { get; }

    /// <summary>Null whenever the data context is not a StyleViewModel.</summary>
    public StyleViewModel StyleViewModel => DataContext as StyleViewModel;

    protected static Label NewEditControlLabel(string text)
    {
      return new Label { Text = text, VerticalAlignment = VerticalAlignment.Center };
    }

    protected NumericUpDownWithUnitParsing NewNumericStepper(int decimalPlaces = 3, double increment = 1.0, double minValue = double.MinValue, double maxValue = double.MaxValue)
    {
      return new NumericUpDownWithUnitParsing(TextEditingStyles)
      {
        DecimalPlaces = decimalPlaces,
        Increment = increment,
        MinValue = minValue,
        MaxValue = maxValue,
        Width = StylePanel.EditWidth
      };
    }

    protected static CheckBox NewCheckBox(string text, bool threeState = false)
    {
      return new CheckBox { Text = text, ThreeState = threeState };
    }

    /// <summary>A table of one row holding the controls in turn; a null control is a cell taking the spare width.</summary>
    protected static TableLayout WrapControlsInTableLayout(params Control[] controls)
    {
      var row = new TableRow();
      foreach (var control in controls ?? new Control[] { null })
        row.Cells.Add(control == null ? new TableCell(null, true) : new TableCell(control));
      return new TableLayout { Spacing = StandardLayout.Spacing, Rows = { row } };
    }

    /// <summary>A segment of a segmented button showing the image of a toggle button kind.</summary>
    protected static ButtonSegmentedItem CreateButtonSegmentedItem(ToggleButtonType type)
    {
      return new ButtonSegmentedItem { Image = AnnotationPanel.GetImage(type) };
    }
  }
}
