// Stand-in for the host's viewport label: a text, plain or as a heading.
namespace Rhino.UI
{
  public class UserInterfaceLabel : UserInterfaceControl
  {
    public UserInterfaceLabel() : this(string.Empty) { }
    public UserInterfaceLabel(string text) { Text = text; }
    public string Text { get; set; }
    public bool IsHeading { get; set; }
    public ControlHorizontalAlignment TextHorizontalAlignment { get; set; } = ControlHorizontalAlignment.Left;
  }
}
