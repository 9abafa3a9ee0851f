/*
 * Builds an aligned dimension between two points in a plane. The points are projected onto the
 * plane, and a dimension line is drawn parallel to them at the given offset. The label goes
 * between the arrows when it fits and outside them otherwise. Alongside the drawn parts it keeps a
 * native Rhino linear dimension on the same points, which BakeGeometry adds to the document.
 */
using Rhino;
using Rhino.DocObjects;
using Rhino.Geometry;
using System;

namespace DimensionComponents
{
    public class AlignedDimension : AbstractDimension
    {
        private Rhino.Geometry.LinearDimension _dim = null;
        public AlignedDimension(Plane plane, Point3d A, Point3d B, double offset, string text, double size)
        {
            // A negative offset swaps A and B. That reverses the tangent and so the side vector
            // built below, which puts the now positive offset on the other side of the measured
            // points.
            if (offset < 0)
            {
                DimensionUtility.Flip(ref A, ref B);
                offset = Math.Abs(offset);
            }
            size = Math.Abs(size);

            A = plane.ClosestPoint(A);
            B = plane.ClosestPoint(B);

            var length = A.DistanceTo(B);

            // When the projections coincide, _dim stays null, so BakeGeometry reports false.
            if (length < RhinoMath.ZeroTolerance)
                return;

            // The caller's text is a composite format whose {0} receives the measured length.
            text = String.Format(text, length);
            var tan = B - A;
            // Local frame: X runs from A to B, and Y is the plane normal crossed with that
            // direction, so the offset is measured inside the input plane. For A=(0,0,0),
            // B=(10,0,0) in world XY with offset 2, the dimension line runs from (0,2,0) to
            // (10,2,0).
            plane = new Plane(A, tan, Vector3d.CrossProduct(plane.ZAxis, tan));

            var width = DimensionUtility.TextWidth(text, size);
            // The label goes between the arrows only when the width that TotalWidth derives from
            // the text width and size is shorter than the measured length.
            if (DimensionUtility.TotalWidth(width, size, 2, size) < length)
            {
                var line = new Line(plane.PointAt(0, offset), tan);
                // The dimension line is split at textS and tangE around the label, which lies on
                // the segment from textE to tangS, and the two arrows point toward each other.
                DimensionUtility.InteriorText(line, width, size, out Point3d textS, out Point3d textE, out Point3d tangS, out Point3d tangE);

                this.AddText(new RotatingText3D(new Line(textE, tangS), text, size));
                this.AddLine(new Line(line.From, textS));
                this.AddLine(new Line(line.To, tangE));

                this.AddLine(new Line(A, line.From), 0, 0.5 * size);
                this.AddLine(new Line(B, line.To), 0, 0.5 * size);

                this.AddPart(new RotatingArrow(new Line(line.From, line.To), size, false));
                this.AddPart(new RotatingArrow(new Line(line.To, line.From), size, false));
            }
            else
            {
                var line = new Line(plane.PointAt(0, offset), tan);
                // Here the label moves outside the span, a line joins textS to textE, and the
                // arrows turn to point outward.
                DimensionUtility.ExteriorText(line, width, size, out Point3d textS, out Point3d textE, out Point3d tangS, out Point3d tangE);

                this.AddText(new RotatingText3D(new Line(tangS, tangE), text, size));
                this.AddLine(new Line(textS, textE));

                this.AddLine(new Line(A, line.From), 0, 0.5 * size);
                this.AddLine(new Line(B, line.To), 0, 0.5 * size);

                this.AddPart(new RotatingArrow(new Line(line.From, -line.Direction), size, false));
                this.AddPart(new RotatingArrow(new Line(line.To, line.Direction), size, false));
            }


            // The native dimension uses 2D coordinates in a plane based at A with its X axis
            // turned onto B − A, so A maps to the origin and B lies on the X axis.
            var newPlane = plane;
            newPlane.Origin = A;
            newPlane.Transform(Transform.Rotation(newPlane.XAxis, B - A, newPlane.Origin));

            newPlane.ClosestParameter(A, out double u, out double v);
            var p0 = new Point2d(u, v);
            newPlane.ClosestParameter(B, out u, out v);
            var p1 = new Point2d(u, v);
            // The dimension-line point is the midpoint raised by the offset. With p0=(0,0),
            // p1=(10,0) and offset 2 it is (5,2), which matches the drawn line.
            var pMid = 0.5 * (p0 + p1) + new Vector2d(0, offset);
            _dim = new Rhino.Geometry.LinearDimension(newPlane, p0, p1, pMid);
            _dim.TextFormula = text;
            _dim.TextHeight = size;
        }

        public override AnnotationBase RhinoDimension => this._dim;

        public override bool BakeGeometry(RhinoDoc doc, ObjectAttributes att, out Guid obj_guid)
        {
            // Nothing is added when construction stopped before the native dimension was made.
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
