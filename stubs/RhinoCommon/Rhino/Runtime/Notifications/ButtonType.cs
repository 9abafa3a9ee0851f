// Stand-in for the buttons a notification's modal can report.
namespace Rhino.Runtime.Notifications
{
  public enum ButtonType
  {
    Confirm = 0,
    Cancel = 1,
    Alternate = 2,
    Closed = 3
  }
}
