// Stand-in for the host's angular dimension editor panel: the dimension's text.
namespace Rhino.UI.Controls
{
  public class AngularDimensionPanel : AnnotationPanel
  {
    public AngularDimensionPanel(bool isStylePanel) : base(!isStylePanel, false) { }
  }
}
