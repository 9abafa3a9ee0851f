/*
 * Restricts picking to text: the Annotation filter narrows the candidates, and the custom filter
 * rejects anything that is not a TextObject holding TextEntity geometry.
 */
using Rhino.DocObjects;
using Rhino.Geometry;
using Rhino.Input.Custom;

namespace Commands.Commands
{
  class TextGetObject : GetObject
  {
    public TextGetObject()
    {
      GeometryFilter = ObjectType.Annotation;
    }

    public override bool CustomGeometryFilter(RhinoObject rhObject, GeometryBase geometry, ComponentIndex componentIndex)
    {
      if (!(rhObject is TextObject) || !(geometry is TextEntity))
        return false;
      return base.CustomGeometryFilter(rhObject, geometry, componentIndex);
    }
  }
}
