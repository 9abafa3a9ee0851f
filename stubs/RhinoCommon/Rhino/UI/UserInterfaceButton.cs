// Stand-in for the host's viewport push button: a control with a caption.
namespace Rhino.UI
{
  public class UserInterfaceButton : UserInterfaceControl
  {
    public UserInterfaceButton() : this(string.Empty) { }
    public UserInterfaceButton(string text) { Text = text; }
    public string Text { get; set; }
    /// <summary>Raised when the button is clicked.</summary>
    public event System.EventHandler Click;
    protected override void OnMouseClick(MouseState args)
    {
      Click?.Invoke(this, System.EventArgs.Empty);
      base.OnMouseClick(args);
    }
  }
}
