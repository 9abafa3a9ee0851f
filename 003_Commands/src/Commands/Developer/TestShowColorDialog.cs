/*
 * Shows a dialog holding one button painted with the remembered color. Clicking it opens Rhino's
 * color dialog, whose callback recolors the button while the user picks.
 */
using Rhino;
using Rhino.Commands;
using Rhino.Display;
using Rhino.UI;
using Rhino.UI.Controls;
using static Rhino.UI.Dialogs;
using Rhino.UI.Forms;

namespace Commands.Commands.Developer
{
  [CommandStyle(Style.ScriptRunner)]
  public class TestShowColorDialog : Command
  {
    public override string EnglishName => nameof(TestShowColorDialog);

    /// <summary>
    /// Lives on the command, so a color accepted in one run is the starting color of the next.
    /// </summary>
    Color4f _color = Color4f.White;
    protected override Result RunCommand(RhinoDoc doc, RunMode mode)
    {
      var button = new Eto.Forms.Button
      {
        BackgroundColor = _color.ToEto()
      };
      var dialog = new CommandDialog
      { 
        Content = button
      };

      button.Click += (s, e) =>
      {
        var ret = Dialogs.ShowColorDialog(dialog, ref _color, true, c => button.BackgroundColor = c.ToEto());
        RhinoApp.WriteLine($"{LocalName}->ShowColorDialog({ret})");
        // After the color dialog returns, the button is repainted from _color, replacing any
        // preview color left by the callback.
        button.BackgroundColor = _color.ToEto();
      };

      // If the dialog ends with anything but Success, the saved value is restored and the color
      // picked in this run is dropped.
      Color4f origColor = _color;
      var rc = dialog.ShowModal(RhinoEtoApp.MainWindow);

      if (rc != Result.Success)
        _color = origColor;

      RhinoApp.WriteLine($"{LocalName}->Result({rc})");
      return rc;
    }

  }
}
