// Stand-in for the host's text editor panel (text engine V9).
namespace Rhino.UI.Controls
{
  public class TextV9Panel : AnnotationV9Panel
  {
    public TextV9Panel(bool hasTextStringBox, bool hasHeightBox, bool hasAligmentButtons) : base(hasTextStringBox, hasHeightBox) { }
  }
}
