using Eto.Drawing;
using Eto.Forms;
using Rhino.Runtime;

namespace ValidationClient.UI.Views
{
  /// <summary>
  /// The message that the evaluation or beta has expired. OK goes on to licensing; the check box
  /// keeps the program open (without saving) instead of closing it.
  /// </summary>
  class RhinoExpiredMessage : Dialog<DialogResult>
  {
    public RhinoExpiredMessage(Mode mode)
    {
      Title = Dialogs.AppTitle();
      Result = DialogResult.Cancel;
      var text = mode == Mode.Beta
        ? Rhino.UI.Localization.LocalizeString("This beta has expired.", -1)
        : Rhino.UI.Localization.LocalizeString("Your evaluation has expired.", -1);
      var keep_open = new CheckBox { Text = Rhino.UI.Localization.LocalizeString("Keep Rhino open without saving", -1) };
      keep_open.CheckedChanged += (sender, args) => KeepRhinoOpen = keep_open.Checked ?? false;

      DefaultButton = new Button { Text = Rhino.UI.Localization.LocalizeString("OK", -1) };
      DefaultButton.Click += (sender, args) => Close(DialogResult.Ok);
      AbortButton = new Button { Text = Rhino.UI.Localization.LocalizeString("Close", -1) };
      AbortButton.Click += (sender, args) => Close(DialogResult.Cancel);

      Content = new TableLayout
      {
        Padding = new Padding(12),
        Spacing = new Size(8, 8),
        Rows =
        {
          new Label { Text = text, Wrap = WrapMode.Word },
          keep_open,
          null,
          new TableLayout(new TableRow(null, DefaultButton, AbortButton)) { Spacing = new Size(8, 8) },
        }
      };
    }

    /// <summary>Whether the user chose to keep the program open.</summary>
    public bool KeepRhinoOpen { get; private set; }
  }
}
