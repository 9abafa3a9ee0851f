// Stand-in for the host's Rhino.UI.ShowMessageButton: the buttons a host message box offers.
namespace Rhino.UI
{
  public enum ShowMessageButton
  {
    OK = 0,
    OKCancel = 1,
    AbortRetryIgnore = 2,
    YesNoCancel = 3,
    YesNo = 4,
    RetryCancel = 5,
  }
}
