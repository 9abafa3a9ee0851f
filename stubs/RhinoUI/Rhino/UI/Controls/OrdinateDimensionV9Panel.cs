// Stand-in for the host's newer ordinate dimension editor panel: the dimension's text.
namespace Rhino.UI.Controls
{
  public class OrdinateDimensionV9Panel : AnnotationV9Panel
  {
    public OrdinateDimensionV9Panel(bool isStylePanel) : base(!isStylePanel, false) { }
  }
}
