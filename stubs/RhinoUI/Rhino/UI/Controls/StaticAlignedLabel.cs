// Stand-in for the host's label aligned with its neighbours.
namespace Rhino.UI.Controls
{
  public class StaticAlignedLabel : Eto.Forms.Label
  {
    public StaticAlignedLabel() { }
    public StaticAlignedLabel(string text) { Text = text; }
    public StaticAlignedLabel(Eto.Forms.TextAlignment alignment) { TextAlignment = alignment; }
  }
}
