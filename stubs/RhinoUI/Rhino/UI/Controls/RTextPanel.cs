// Stand-in for the host's earlier text editor panel.
namespace Rhino.UI.Controls
{
  public class RTextPanel : AnnotationPanel
  {
    public RTextPanel(bool hasTextStringBox, bool hasHeightBox, bool hasAligmentButtons) : base(hasTextStringBox, hasHeightBox) { }
  }
}
