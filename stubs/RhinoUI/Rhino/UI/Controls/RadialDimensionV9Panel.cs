// Stand-in for the host's newer radial dimension editor panel: the dimension's text.
namespace Rhino.UI.Controls
{
  public class RadialDimensionV9Panel : AnnotationV9Panel
  {
    public RadialDimensionV9Panel(bool isStylePanel) : base(!isStylePanel, false) { }
  }
}
