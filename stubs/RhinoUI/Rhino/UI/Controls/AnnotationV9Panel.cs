// Stand-in for the host's base of the newer annotation editor panels (text engine V9).
namespace Rhino.UI.Controls
{
  public class AnnotationV9Panel : AnnotationPanel
  {
    protected AnnotationV9Panel(bool hasTextStringBox = true, bool hasHeightBox = false) : base(hasTextStringBox, hasHeightBox) { }
  }
}
