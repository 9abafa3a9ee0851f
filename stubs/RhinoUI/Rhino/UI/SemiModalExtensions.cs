// Stand-in for the host's semi-modal dialog helpers: the dialog is shown modally.
namespace Rhino.UI
{
  public static class SemiModalExtensions
  {
    public static T ShowSemiModal<T>(this Eto.Forms.Dialog<T> dialog, RhinoDoc document, Eto.Forms.Window parent)
    {
      return dialog.ShowModal(parent);
    }
    public static void ShowSemiModal(this Eto.Forms.Dialog dialog, RhinoDoc document, Eto.Forms.Window parent)
    {
      dialog.ShowModal(parent);
    }
    public static T ShowSemiModal<T>(this Eto.Forms.Dialog<T> dialog, uint documentSerialNumber, Eto.Forms.Window parent)
    {
      return dialog.ShowModal(parent);
    }
  }
}
