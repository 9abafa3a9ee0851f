// Stand-in for the host's newer angular dimension editor panel: the dimension's text.
namespace Rhino.UI.Controls
{
  public class AngularDimensionV9Panel : AnnotationV9Panel
  {
    public AngularDimensionV9Panel(bool isStylePanel) : base(!isStylePanel, false) { }
  }
}
