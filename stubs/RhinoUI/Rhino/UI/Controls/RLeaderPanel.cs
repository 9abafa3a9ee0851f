// Stand-in for the host's earlier leader editor panel.
namespace Rhino.UI.Controls
{
  public class RLeaderPanel : AnnotationPanel
  {
    public RLeaderPanel(bool hasTextStringBox, bool hasHeightBox) : base(hasTextStringBox, hasHeightBox) { }
  }
}
