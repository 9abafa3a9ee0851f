// Stand-in for the host's Eto dialog that sizes to its content and carries command buttons.
namespace Eto.Forms
{
  public class AutoSizingDialogCommands<T> : Dialog<T>
  {
    public AutoSizingDialogCommands() { Resizable = false; }
  }
}
