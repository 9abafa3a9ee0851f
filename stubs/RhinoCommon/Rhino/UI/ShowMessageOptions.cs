// Stand-in for the host's Rhino.UI.ShowMessageOptions: how a host message box is placed.
namespace Rhino.UI
{
  [System.Flags]
  public enum ShowMessageOptions
  {
    None = 0,
    TopMost = 0x40000,
  }
}
