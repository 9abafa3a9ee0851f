// Stand-in for the host's arrowhead picker of the annotation properties: a drop-down of the arrowhead types (no images drawn).
using Eto.Forms;

namespace Rhino.UI.ObjectPropertiesPanel
{
  public class AnnotationArrowheadControl : EnumDropDown<DocObjects.DimensionStyle.ArrowType>
  {
  }
}
