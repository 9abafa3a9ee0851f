// Stand-in for the host's ordinate dimension editor panel: the dimension's text.
namespace Rhino.UI.Controls
{
  public class OrdinateDimensionPanel : AnnotationPanel
  {
    public OrdinateDimensionPanel(bool isStylePanel) : base(!isStylePanel, false) { }
  }
}
