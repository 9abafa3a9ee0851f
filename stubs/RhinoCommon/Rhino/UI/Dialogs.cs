// Stand-in for the host's Rhino.UI.Dialogs: the host shows no splash screen here.
namespace Rhino.UI
{
  public static class Dialogs
  {
    public static void KillSplash() { }
    /// <summary>The about box: its text goes to the command line.</summary>
    public static void ShowAboutDialog(bool forceSimpleDialog)
    {
      RhinoApp.WriteLine("Host stand-in, version " + RhinoApp.Version);
    }

    /// <summary>A message box (an Eto one) that answers with the button it was closed with.</summary>
    public static ShowMessageResult ShowMessage(string message, string title, ShowMessageButton buttons, ShowMessageIcon icon)
    {
      return ShowMessage(null, message, title, buttons, icon);
    }

    public static ShowMessageResult ShowMessage(object parent, string message, string title, ShowMessageButton buttons, ShowMessageIcon icon,
      ShowMessageDefaultButton defaultButton = ShowMessageDefaultButton.Button1, ShowMessageOptions options = ShowMessageOptions.None, ShowMessageMode mode = ShowMessageMode.ApplicationModal)
    {
      var eto_buttons = buttons == ShowMessageButton.OKCancel ? Eto.Forms.MessageBoxButtons.OKCancel : Eto.Forms.MessageBoxButtons.OK;
      var type = icon == ShowMessageIcon.Error ? Eto.Forms.MessageBoxType.Error : Eto.Forms.MessageBoxType.Information;
      var result = parent is Eto.Forms.Control control
        ? Eto.Forms.MessageBox.Show(control, message, title, eto_buttons, type, Eto.Forms.MessageBoxDefaultButton.OK)
        : Eto.Forms.MessageBox.Show(message, title, eto_buttons, type, Eto.Forms.MessageBoxDefaultButton.OK);
      switch (result)
      {
        case Eto.Forms.DialogResult.Ok: return ShowMessageResult.OK;
        case Eto.Forms.DialogResult.Cancel: return ShowMessageResult.Cancel;
      }
      return ShowMessageResult.None;
    }
  }
}
