// Stand-in for the host's linear dimension editor panel: the dimension's text.
namespace Rhino.UI.Controls
{
  public class LinearDimensionPanel : AnnotationPanel
  {
    public LinearDimensionPanel(bool isStylePanel) : base(!isStylePanel, false) { }
  }
}
