/*
 * Dimensions a line segment directly on itself. The label and arrows are laid out along the
 * segment, inside it when the label fits and outside otherwise. A native Rhino linear dimension on
 * the same endpoints is kept for BakeGeometry.
 */
using Rhino;
using Rhino.DocObjects;
using Rhino.Geometry;
using System;

namespace DimensionComponents
{
    public class LineDimension : AbstractDimension
    {
        private Rhino.Geometry.LinearDimension _dim = null;
        public LineDimension(Line line, string text, double size)
        {
            Format = text;
            var length = line.Length;
            // A segment shorter than zero tolerance leaves _dim null, so BakeGeometry returns
            // false.
            if (length < RhinoMath.ZeroTolerance)
                return;

            // {0} in the caller's format receives the segment length.
            text = String.Format(text, length);
            var A = line.From;
            var B = line.To;
            var tan = line.UnitTangent;

            var width = DimensionUtility.TextWidth(text, size);
            // Only a strictly greater total width sends the label outside; an exact tie stays
            // inside.
            if (DimensionUtility.TotalWidth(width, size, 2, size) > length)
            {
                // Outside layout: the arrows at each end point away from the segment, and a line
                // links textS to textE beside the label.
                DimensionUtility.ExteriorText(line, width, size, out Point3d textS, out Point3d textE, out Point3d tangS, out Point3d tangE);

                this.AddText(new RotatingText3D(new Line(tangS, tangE), text, size));
                this.AddLine(new Line(textS, textE));

                this.AddArrow(A, -tan, size, true);
                this.AddArrow(B, tan, size, true);
            }
            else
            {
                DimensionUtility.InteriorText(line, width, size, out Point3d textS, out Point3d textE, out Point3d tangS, out Point3d tangE);

                this.AddText(new RotatingText3D(new Line(textE, tangS), text, size));
                this.AddLine(new Line(A, textS));
                this.AddLine(new Line(B, tangE));
                this.AddArrow(A, tan, size, true);
                this.AddArrow(B, -tan, size, true);
            }

            // The plane is fitted through the two endpoints and its X axis is turned onto the line
            // direction, so both ends get 2D coordinates on one axis.
            Plane.FitPlaneToPoints(new[] { line.From, line.To }, out Plane plane);
            plane.Transform(Transform.Rotation(plane.XAxis, line.Direction, plane.Origin));

            plane.ClosestParameter(A, out double u, out double v);
            var p0 = new Point2d(u, v);
            plane.ClosestParameter(B, out u, out v);
            var p1 = new Point2d(u, v);
            // The dimension-line point is the plain midpoint, so the native dimension lies on the
            // segment itself with no offset.
            var pMid = 0.5 * (p0 + p1);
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
