using Rhino.Display;
using Rhino.Geometry;
using System.Drawing;

namespace DimensionComponents
{
    /// <summary>
    /// A drawn piece of a dimension (arrow, text, dot) that turns to face the viewport.
    /// </summary>
    public interface IDimensionPart
    {
        BoundingBox BoundingBox { get; }
        void Transform(Transform xform);
        void Draw(DisplayPipeline display, RhinoViewport viewport, Color color);
    }
}
