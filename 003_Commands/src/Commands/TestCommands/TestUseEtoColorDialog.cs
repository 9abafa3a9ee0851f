/*
 * Hidden command that replaces Rhino's color dialogs with Eto-based ones. On the current Eto
 * platform it registers Rhino handlers for the Eto color dialog and the color list dialog, plus a
 * themed color picker on macOS only. It then installs ShowEtoColorDialog as the custom color
 * dialog callback. After that, color requests through Dialogs show a RhinoColorDialog that starts
 * from the request's title and input color.
 */
using Eto;
using Eto.Forms;

using Rhino;
using Rhino.Commands;
using Rhino.UI;
using Rhino.UI.Controls;
using Rhino.UI.Forms;
using Rhino.Runtime;

namespace Commands.Commands.TestCommands
{
  [CommandStyle(Rhino.Commands.Style.Hidden)]
  public class TestUseEtoColorDialog : Rhino.Commands.Command
  {
    public override string EnglishName
    {
      get { return "TestUseEtoColorDialog"; }
    }

    public TestUseEtoColorDialog()
    {
    }

    protected override Result RunCommand(RhinoDoc doc, RunMode mode)
    {
      Platform platform = Eto.Platform.Instance;
      platform.Add<ColorDialog.IHandler>(() => new RhinoColorDialogHandler());
      platform.Add<ColorListDialog.IHandler>(() => new RhinoColorDialogHandler());
      // Only the color picker handler depends on the platform; the two dialog handlers are
      // registered everywhere.
      if (HostUtils.RunningOnOSX)
        platform.Add<ColorPicker.IHandler>(() => new ThemedColorPickerHandler());

      Dialogs.SetCustomColorDialog(ShowEtoColorDialog);

      return Result.Success;
    }

    static void ShowEtoColorDialog(object sender, GetColorEventArgs e)
    {
      RhinoColorDialog dlg = new RhinoColorDialog
      {
        Title = e.Title,
        Color = e.InputColor.ToEto(),
        ColorList = ColorList.Default
      };
      if (dlg.ShowModal())
      {
        // SelectedColor is written only when the user confirms; if the dialog is cancelled, the
        // event args are left as they were.
        e.SelectedColor = System.Drawing.Color.FromArgb(dlg.Color.ToArgb());
      }
    }
  }
}
