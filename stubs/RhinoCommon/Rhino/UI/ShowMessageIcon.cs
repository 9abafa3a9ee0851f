// Stand-in for the host's Rhino.UI.ShowMessageIcon: the icon of a host message box.
namespace Rhino.UI
{
  public enum ShowMessageIcon
  {
    None = 0,
    Error = 16,
    Question = 32,
    Warning = 48,
    Exclamation = 48,
    Information = 64,
  }
}
