// Stand-in for the host's leader editor panel (text engine V9).
namespace Rhino.UI.Controls
{
  public class LeaderV9Panel : AnnotationV9Panel
  {
    public LeaderV9Panel(bool hasTextStringBox, bool hasHeightBox) : base(hasTextStringBox, hasHeightBox) { }
  }
}
