// Stand-in for the host's Rhino.UI.ShowMessageDefaultButton: which button of a host message box is the default.
namespace Rhino.UI
{
  public enum ShowMessageDefaultButton
  {
    Button1 = 0,
    DefaultButton1 = Button1,
  }
}
