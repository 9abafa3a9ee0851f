// Stand-in for the host's clipping-plane arrowhead picker of the annotation properties: a drop-down of the clipping arrowhead types (no images drawn).
using Eto.Forms;

namespace Rhino.UI.ObjectPropertiesPanel
{
  public class AnnotationClippingArrowheadControl : EnumDropDown<DocObjects.DimensionStyle.ClippingArrowType>
  {
  }
}
