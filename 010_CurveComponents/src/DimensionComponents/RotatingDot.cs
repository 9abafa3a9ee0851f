/*
 * Keeps a point and a radius and draws a circle outline around the point, in a plane facing the
 * camera, so the dot stays round from every view. Transforms move only the point, never the
 * radius.
 */
using Rhino.Display;
using Rhino.Geometry;
using System.Drawing;

namespace DimensionComponents
{
    /// <summary>
    /// Round dot at a point, facing the viewport.
    /// </summary>
    public class RotatingDot : IDimensionPart
    {
        private Point3d _point;
        private readonly double _radius;

        public RotatingDot(Point3d point, double radius)
        {
            _point = point;
            _radius = radius;
        }

        public Point3d Point => _point;
        public double Radius => _radius;

        public BoundingBox BoundingBox
        {
            get
            {
                var box = new BoundingBox(_point, _point);
                // A point box inflated by the radius is a cube that holds the circle at any
                // orientation.
                box.Inflate(_radius);
                return box;
            }
        }

        public void Transform(Transform xform)
        {
            _point.Transform(xform);
        }

        public void Draw(DisplayPipeline display, RhinoViewport viewport, Color color)
        {
            var circle = new Circle(new Plane(_point, -viewport.CameraDirection), _radius);
            display.DrawCircle(circle, color);
        }
    }
}
