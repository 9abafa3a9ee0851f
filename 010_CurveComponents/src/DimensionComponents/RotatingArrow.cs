using Rhino.Display;
using Rhino.Geometry;
using System.Drawing;

namespace DimensionComponents
{
    /// <summary>
    /// Arrowhead with its tip at the start of the line and its body along the line, turned to face
    /// the viewport. A hollow arrow is drawn as an outline.
    /// </summary>
    public class RotatingArrow : IDimensionPart
    {
        private Line _line;
        private readonly double _size;
        private readonly bool _hollow;

        public RotatingArrow(Line line, double size, bool hollow)
        {
            _line = line;
            _size = size;
            _hollow = hollow;
        }

        public Point3d Tip => _line.From;
        public double Size => _size;
        public bool Hollow => _hollow;

        public BoundingBox BoundingBox
        {
            get
            {
                var box = new BoundingBox(_line.From, _line.From + _line.UnitTangent * _size);
                box.Inflate(0.25 * _size);
                return box;
            }
        }

        public void Transform(Transform xform)
        {
            _line.Transform(xform);
        }

        public void Draw(DisplayPipeline display, RhinoViewport viewport, Color color)
        {
            Draw(display, viewport, color, _size);
        }

        /// <summary>Draws the arrow at the given size, e.g. a constant size on screen.</summary>
        public void Draw(DisplayPipeline display, RhinoViewport viewport, Color color, double size)
        {
            var corners = Corners(viewport.CameraDirection, size);
            if (corners == null) return;
            display.DrawPolygon(corners, color, !_hollow);
        }

        /// <summary>Tip and the two back corners, in the plane of the arrow and the view direction.</summary>
        public Point3d[] Corners(Vector3d viewDirection, double size)
        {
            var dir = _line.UnitTangent;
            if (dir.IsZero) return null;
            var side = Vector3d.CrossProduct(dir, viewDirection);
            if (!side.Unitize())
                side = dir.IsParallelTo(Vector3d.ZAxis) == 0 ? Vector3d.CrossProduct(dir, Vector3d.ZAxis) : Vector3d.CrossProduct(dir, Vector3d.XAxis);
            side.Unitize();
            var back = _line.From + dir * size;
            return new[] { _line.From, back + side * (0.25 * size), back - side * (0.25 * size) };
        }
    }
}
