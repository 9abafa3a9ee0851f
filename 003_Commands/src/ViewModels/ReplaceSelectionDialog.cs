/*
 * Modal dialog that says a named selection with the given name already exists and asks whether to
 * add to it, replace it or cancel. Each button stores its choice in Result and then closes the
 * dialog, so callers read Result after the dialog returns.
 */
using Eto.Drawing;
using Eto.Forms;
using Rhino.UI;

namespace Commands.ViewModels
{
  internal class ReplaceSelectionDialog : Dialog
  {
    /// <summary>
    /// Closing the window without a button leaves Result at whatever it already held, which is its
    /// default if it was never set.
    /// </summary>
    public NsDialogResult Result { get; set; }

    public ReplaceSelectionDialog(string selectionName)
    {
      var selectionExists = Localization.LocalizeString("A selection named", 2184);
      var alreadyExists = Localization.LocalizeString("already exists.", 2185);
      var addOrReplace = Localization.LocalizeString("Add to the existing selection or replace it?", 2186);

      // For the name "Walls" with untranslated strings, this reads: A selection named "Walls"
      // already exists.
      Label selectionText = new Label { Text = $"{selectionExists} \"{selectionName}\" {alreadyExists}" };
      Label choiceText = new Label { Text = addOrReplace };

      var layout = new TableLayout { Spacing = new Size(8, 8) };
      layout.Rows.Add(new TableRow(new TableCell(selectionText)));
      layout.Rows.Add(new TableRow(new TableCell(choiceText)));
      // Add some space between the text and buttons.
      layout.Rows.Add(new TableRow(new Label()));

      var add = new Button { Text = Localization.LocalizeString("Add", 2187) };
      add.Click += (sender, args) =>
      {
        Result = NsDialogResult.Append;
        Close();
      };

      var replace = new Button { Text = Localization.LocalizeString("Replace", 2188) };
      replace.Click += (sender, args) =>
      {
        Result = NsDialogResult.Replace;
        Close();
      };

      var cancel = new Button { Text = Localization.LocalizeString("Cancel", 2189) };
      cancel.Click += (sender, args) =>
      {
        Result = NsDialogResult.Cancel;
        Close();
      };

      var buttons = new TableLayout { Spacing = new Size(6, 8) };
      buttons.Rows.Add(
        new TableRow
        (
          new TableCell(add),
          new TableCell(replace),
          new TableCell(cancel)
        )
      );


      layout.Rows.Add(new TableRow(new TableCell(buttons)));

      Title = Localization.LocalizeString("Save named selection option", 2190);
      Padding = new Padding(10, 10, 10, 8);
      Content = layout;
      // Pressing Enter triggers Add, so the default choice is Append.
      DefaultButton = add;
    }
  }
}
