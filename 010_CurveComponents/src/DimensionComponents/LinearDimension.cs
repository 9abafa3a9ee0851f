/*
 * Measures how far apart two points are once projected onto a reference line. It draws extension
 * lines from points that lie off the line and a dimension line between the projections. The label
 * is placed inside or outside as in the other linear dimensions, and a native Rhino linear
 * dimension over the original points is kept for baking.
 */
using System;
using Rhino.DocObjects;
using Rhino.Geometry;
using Rhino;

namespace DimensionComponents
{
    public class LinearDimension : AbstractDimension
    {
        private Rhino.Geometry.LinearDimension _dim = null;
        public LinearDimension(Point3d A, Point3d B, Line line, string text, double size)
        {
            Format = text;
            // An invalid or zero-length reference line, or an invalid point, stops before anything
            // is drawn and leaves _dim null.
            if (!line.IsValid || line.Length == 0)
                return;
            if (!A.IsValid || !B.IsValid)
                return;

            //flip if size is negative
            if (size < 0)
            {
                DimensionUtility.Flip(ref A, ref B);
                size = Math.Abs(size);
            }

            // Projection uses the unbounded line, so points beyond the segment's ends still
            // project onto its extension.
            Point3d A1 = line.ClosestPoint(A, false);
            Point3d B1 = line.ClosestPoint(B, false);
            var lengthAB = A.DistanceTo(B);
            // For A=(0,0,0), B=(3,4,0) and a line along X, the projections are A1=(0,0,0) and
            // B1=(3,0,0), giving length 3 and lengthAB 5.
            var length = A1.DistanceTo(B1);
            if (lengthAB < RhinoMath.ZeroTolerance)
                return;

            // {0} receives the projected length and {1} the direct distance between A and B.
            text = String.Format(text, length, lengthAB);

            //draw extensions if off axis
            if (A.DistanceTo(A1) > RhinoMath.ZeroTolerance)
                this.AddLine(new Line(A, A1), 0, 0.5 * size);
            if (B.DistanceTo(B1) > RhinoMath.ZeroTolerance)
                this.AddLine(new Line(B, B1), 0, 0.5 * size);
            // The reference line is replaced by the projected span, so the layout below works on
            // A1–B1.
            line.From = A1;
            line.To = B1;

            var lineLength = line.Length;
            // When A and B project to the same spot, as when AB is perpendicular to the line, only
            // the extension lines remain.
            if (lineLength < RhinoMath.ZeroTolerance)
                return;

            //draw dimension
            var width = DimensionUtility.TextWidth(text, size);
            // Only a strictly greater total width sends the label outside the projected span.
            if (DimensionUtility.TotalWidth(width, size, 2, size) > lineLength)
            {
                DimensionUtility.ExteriorText(line, width, size, out Point3d textS, out Point3d textE, out Point3d tangS, out Point3d tangE);

                this.AddText(new RotatingText3D(new Line(tangS, tangE), text, size));
                this.AddLine(new Line(textS, textE));

                this.AddPart(new RotatingArrow(new Line(A1, -line.Direction), size, false));
                this.AddPart(new RotatingArrow(new Line(B1, line.Direction), size, false));
            }
            else
            {
                DimensionUtility.InteriorText(line, width, size, out Point3d textS, out Point3d textE, out Point3d tangS, out Point3d tangE);

                this.AddText(new RotatingText3D(new Line(textE, tangS), text, size));
                this.AddLine(new Line(A1, textS));
                this.AddLine(new Line(B1, tangE));

                this.AddPart(new RotatingArrow(new Line(A1, line.Direction), size, false));
                this.AddPart(new RotatingArrow(new Line(B1, -line.Direction), size, false));
            }

            // The plane is fitted through the projections and the originals, based at A1, and has
            // its X axis turned onto B1 − A1, so the native dimension measures along the reference
            // direction.
            Plane.FitPlaneToPoints(new[] { A1, B1, A, B }, out Plane plane);
            plane.Origin = A1;
            plane.Transform(Transform.Rotation(plane.XAxis, B1 - A1, plane.Origin));

            plane.ClosestParameter(A, out double u, out double v);
            var p0 = new Point2d(u, v);
            plane.ClosestParameter(B, out u, out v);
            var p1 = new Point2d(u, v);
            // The dimension-line point is the midpoint of the projections, so the native dimension
            // line lies on the reference line while p0 and p1 stay at the original points.
            plane.ClosestParameter(0.5 * (A1 + B1), out u, out v);
            var pMid = new Point2d(u, v);

            _dim = new Rhino.Geometry.LinearDimension(plane, p0, p1, pMid);
            _dim.TextFormula = text;
            _dim.TextHeight = size;
        }

        public override AnnotationBase RhinoDimension => this._dim;

        public override bool BakeGeometry(RhinoDoc doc, ObjectAttributes att, out Guid obj_guid)
        {
            if (this._dim == null)
            {
                obj_guid = Guid.Empty;
                return false;
            }

            obj_guid = doc.Objects.AddLinearDimension(this._dim, att);
            return true;
        }
    }
}
