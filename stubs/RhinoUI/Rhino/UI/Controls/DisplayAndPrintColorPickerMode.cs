// Stand-in for the host's ways of showing its display-and-print colour picker.
namespace Rhino.UI.Controls
{
  public enum DisplayAndPrintColorPickerMode
  {
    Dropdown,
    Buttons
  }
}
