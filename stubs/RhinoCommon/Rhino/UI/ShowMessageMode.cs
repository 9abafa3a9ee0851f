// Stand-in for the host's Rhino.UI.ShowMessageMode: what a host message box blocks.
namespace Rhino.UI
{
  public enum ShowMessageMode
  {
    ApplicationModal = 0,
  }
}
