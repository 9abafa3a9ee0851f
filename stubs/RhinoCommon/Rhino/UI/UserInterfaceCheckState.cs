// Stand-in for the host's state of a viewport check box.
namespace Rhino.UI
{
  public enum UserInterfaceCheckState { Unchecked = 0, Checked = 1, Indeterminate = 2 }
}
