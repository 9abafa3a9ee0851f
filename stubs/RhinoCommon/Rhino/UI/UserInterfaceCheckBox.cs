// Stand-in for the host's viewport check box: a click checks it, or clears it when checked.
namespace Rhino.UI
{
  public class UserInterfaceCheckBox : UserInterfaceControl
  {
    public UserInterfaceCheckBox() : this(string.Empty) { }
    public UserInterfaceCheckBox(string text) { Text = text; }
    public string Text { get; set; }
    public UserInterfaceCheckState CheckState { get; set; } = UserInterfaceCheckState.Unchecked;
    protected override void OnMouseClick(MouseState args)
    {
      CheckState = CheckState == UserInterfaceCheckState.Checked ? UserInterfaceCheckState.Unchecked : UserInterfaceCheckState.Checked;
      base.OnMouseClick(args);
    }
  }
}
