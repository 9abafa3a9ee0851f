using System.Collections.Generic;
using System.Linq;
using Eto.Forms;

namespace ValidationClient.UI.Views
{
  /// <summary>A table of labelled fields whose validators all run when it is validated.</summary>
  class ValidatingTableLayout : TableLayout
  {
    readonly List<ControlValidator> m_validators = new List<ControlValidator>();

    public void AddRow(string label, Control control) => AddRow(new Label { Text = label, VerticalAlignment = VerticalAlignment.Center }, control);

    public void AddRow(Control label, Control control) => Rows.Add(new TableRow(new TableCell(label), new TableCell(control, true)));

    public void AddValidator(ControlValidator validator) => m_validators.Add(validator);

    /// <summary>Runs every validator (each shows its own state) and answers whether all passed.</summary>
    public bool Validate() => m_validators.Select(v => v.IsValid).ToList().All(valid => valid);
  }
}
