// Stand-in for the host's radial dimension editor panel: the dimension's text.
namespace Rhino.UI.Controls
{
  public class RadialDimensionPanel : AnnotationPanel
  {
    public RadialDimensionPanel(bool isStylePanel) : base(!isStylePanel, false) { }
  }
}
