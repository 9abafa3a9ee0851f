using Rhino.Display;
using Rhino.Geometry;
using System.Drawing;

namespace DimensionComponents
{
    /// <summary>
    /// Text laid along a line, from its start, kept readable from the viewport: it is turned over
    /// when seen from behind or running right to left.
    /// </summary>
    public class RotatingText3D : IDimensionPart
    {
        private Line _line;

        public RotatingText3D(Line line, string text, double size)
        {
            _line = line;
            Text = text;
            Size = size;
        }

        public string Text { get; }
        public double Size { get; }
        public Line Line => _line;

        public BoundingBox BoundingBox
        {
            get
            {
                var box = _line.BoundingBox;
                box.Inflate(Size);
                return box;
            }
        }

        public void Transform(Transform xform)
        {
            _line.Transform(xform);
        }

        /// <summary>The plane the text is drawn in for this view direction.</summary>
        public Plane TextPlane(Vector3d viewDirection)
        {
            var x = _line.UnitTangent;
            var z = -viewDirection;
            if (!z.Unitize() || x.IsParallelTo(z) != 0) z = Vector3d.ZAxis;
            var y = Vector3d.CrossProduct(z, x);
            var origin = _line.From;
            var plane = new Plane(origin, x, y);
            // Seen from behind, the text is mirrored about its baseline centre to read left to right.
            if (plane.ZAxis * viewDirection > 0)
                plane = new Plane(_line.From + x * DimensionUtility.TextWidth(Text, Size), -x, y);
            return plane;
        }

        public void Draw(DisplayPipeline display, RhinoViewport viewport, Color color)
        {
            if (string.IsNullOrEmpty(Text)) return;
            display.Draw3dText(new Text3d(Text, TextPlane(viewport.CameraDirection), Size), color);
        }
    }
}
