// Stand-in for the host's dimmed secondary label.
namespace Rhino.UI.Controls
{
  public class SecondaryLabel : Eto.Forms.Label
  {
    public SecondaryLabel() { }
    public SecondaryLabel(string text) { Text = text; }
  }
}
