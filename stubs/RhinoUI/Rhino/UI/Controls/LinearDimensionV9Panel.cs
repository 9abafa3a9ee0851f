// Stand-in for the host's newer linear dimension editor panel: the dimension's text.
namespace Rhino.UI.Controls
{
  public class LinearDimensionV9Panel : AnnotationV9Panel
  {
    public LinearDimensionV9Panel(bool isStylePanel) : base(!isStylePanel, false) { }
  }
}
