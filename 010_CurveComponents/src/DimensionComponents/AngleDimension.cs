/*
 * Builds angular dimensions in three ways: from a vertex and two leg points, from two points
 * projected onto a guide circle, and from an existing arc pushed out by an offset. The label
 * pattern receives the angle in degrees as {0} and in radians as {1}. A native Rhino angular
 * dimension is created for baking whenever the geometry allows it. Each constructor also draws its
 * own arc, leg or extension lines, arrows and rotating text. The circle and arc constructors fall
 * back step by step: text along the arc, then text turned across it, then text beside the
 * midpoint, then text outside. The vertex constructor chooses only between inside and outside.
 */
using Rhino;
using Rhino.DocObjects;
using Rhino.Geometry;
using System;

namespace DimensionComponents
{
    public class AngleDimension : AbstractDimension
    {
        private AngularDimension _dim = null;
        public AngleDimension(Point3d M, Point3d A, Point3d B, string text, double size, bool reflex)
        {
            // Format keeps the raw pattern before text is replaced by the formatted label.
            Format = text;

            size = Math.Abs(size);
            // The legs are drawn before any check, so they remain even when no arc can be built.
            this.AddLine(new Line(M, A));
            this.AddLine(new Line(M, B));

            // The arc radius is 85% of the shorter leg; legs of 10 and 4 give a radius of 3.4.
            var length = 0.85 * Math.Min(M.DistanceTo(A), M.DistanceTo(B));
            if (length < RhinoMath.ZeroTolerance)
                return;

            var tanA = A - M;
            var tanB = B - M;

            // Parallel or opposite legs give no defined plane; the two leg lines stay drawn but no arc or
            // native dimension is made.
            if (tanA.IsParallelTo(tanB, RhinoMath.ToRadians(0.01)) != 0)
                return;

            // Both legs are rescaled to that radius, so the new A and B lie on one circle around
            // M.
            tanA.Unitize();
            tanB.Unitize();
            tanA *= length;
            tanB *= length;

            A = M + tanA;
            B = M + tanB;

            var plane = new Plane(M, tanA, tanB);
            // The angle is measured in the plane spanned by the legs. A reflex request replaces it
            // by its complement to a full turn, so 60° becomes 300°.
            var alpha = Vector3d.VectorAngle(tanA, tanB, plane);
            if (reflex)
                alpha = 2 * Math.PI - alpha;

            var tan = tanA;
            // Turning tanA a quarter turn about the plane normal gives the tangent at A heading
            // toward B. Reversing it makes the three-point arc run the long way round for the
            // reflex angle.
            tan.Rotate(0.5 * Math.PI, plane.ZAxis);
            if (reflex)
                tan.Reverse();

            var arc = new Arc(A, tan, B);

            text = String.Format(text, RhinoMath.ToDegrees(alpha), alpha);
            // The 0.01 is passed as the constructor's offset argument.
            _dim = new AngularDimension(arc, 0.01);
            _dim.TextHeight = size;
            _dim.TextFormula = text;

            var width = DimensionUtility.TextWidth(text, size);
            // This fit test compares against 85% of the chord between the rescaled ends, not
            // against the arc length.
            if (DimensionUtility.TotalWidth(width, size, 2, size) < 0.85 * A.DistanceTo(B))
            {
                // Inside layout: two arc pieces run from each end along the arc to textS and
                // tangE, the label sits on textE–tangS, and the arrows point along the arc into
                // the span.
                DimensionUtility.InteriorText(arc, width, size, out Point3d textS, out Point3d textE, out Point3d tangS, out Point3d tangE);
                this.AddText(new RotatingText3D(new Line(textE, tangS), text, size));
                this.AddArc(new Arc(arc.StartPoint, arc.TangentAt(arc.StartAngle), textS));
                this.AddArc(new Arc(arc.EndPoint, -arc.TangentAt(arc.EndAngle), tangE));

                this.AddPart(new RotatingArrow(new Line(A, arc.TangentAt(arc.StartAngle)), size, false));
                this.AddPart(new RotatingArrow(new Line(B, -arc.TangentAt(arc.EndAngle)), size, false));
            }
            else
            {
                // Outside layout: the full arc is drawn and extended by straight lines from its
                // ends to textS and textE. The arrows point out toward those points, and the label
                // sits on tangS–tangE.
                DimensionUtility.ExteriorText(arc, width, size, out Point3d textS, out Point3d textE, out Point3d tangS, out Point3d tangE);

                this.AddArc(arc);
                this.AddLine(new Line(textS, arc.StartPoint));
                this.AddLine(new Line(textE, arc.EndPoint));

                this.AddArrow(arc.StartPoint, textS - arc.StartPoint, size, false);
                this.AddArrow(arc.EndPoint, textE - arc.EndPoint, size, false);

                this.AddText(new RotatingText3D(new Line(tangS, tangE), text, size));
            }
        }

        /// <summary>
        /// Measures the arc of the guide circle between the projections of A and B. It follows the
        /// circle's own direction from A's projection, so the result can exceed 180°.
        /// </summary>
        public AngleDimension(Circle guide, Point3d A, Point3d B, string text, double size)
        {
            Format = text;

            size = Math.Abs(size);

            // A guide with zero radius leaves nothing drawn and no native dimension.
            if (guide.Radius <= RhinoMath.ZeroTolerance)
                return;

            Point3d Ap = guide.ClosestPoint(A);
            Point3d Bp = guide.ClosestPoint(B);
            // The extension lines from the original points to the circle are added before the
            // coincidence check, so they stay even when both projections coincide.
            this.AddLine(new Line(A, Ap), 0, 0.5 * size);
            this.AddLine(new Line(B, Bp), 0, 0.5 * size);

            if (Ap.DistanceTo(Bp) < RhinoMath.ZeroTolerance)
                return;

            guide.ClosestParameter(Ap, out double t);
            var tan = guide.TangentAt(t);
            // Starting the arc with the circle's tangent at Ap and ending it at Bp keeps it on the
            // guide circle.
            var arc = new Arc(Ap, tan, Bp);

            text = String.Format(text, RhinoMath.ToDegrees(arc.Angle), arc.Angle);
            _dim = new AngularDimension(arc, 0.01);
            _dim.TextHeight = size;
            _dim.TextFormula = text;

            var width = DimensionUtility.TextWidth(text, size);
            // The fit tests here compare against fractions of the arc length: 90% when text must
            // fit, 105% when only the arrows must.
            if (DimensionUtility.TotalWidth(width, size, 2, size) < 0.9 * arc.Length)
            {
                DimensionUtility.InteriorText(arc, width, size, out Point3d tS, out Point3d tE, out Point3d pS, out Point3d pE);
                this.AddText(new RotatingText3D(new Line(tE, pS), text, size));
                this.AddArc(new Arc(arc.StartPoint, arc.TangentAt(arc.StartAngle), tS));
                this.AddArc(new Arc(arc.EndPoint, -arc.TangentAt(arc.EndAngle), pE));
                this.AddPart(new RotatingArrow(new Line(arc.StartPoint, arc.TangentAt(arc.StartAngle)), size, false));
                this.AddPart(new RotatingArrow(new Line(arc.EndPoint, -arc.TangentAt(arc.EndAngle)), size, false));
            }
            else
            {
                // Second attempt: fit the label by its height, as if it were turned to run across
                // the arc.
                double textHeight = DimensionUtility.TextHeight(text, size);
                if (DimensionUtility.TotalWidth(textHeight, size, 2, size) < 0.9 * arc.Length)
                {
                    DimensionUtility.InteriorText(arc, textHeight, size, out Point3d tS, out Point3d tE, out Point3d pS, out Point3d pE);
                    var line = new Line(tE, pS);
                    // The gap that InteriorText leaves for a label textHeight wide grows by
                    // 0.5·(width − textHeight) at each end; a label 6 wide and 1 high adds 2.5 per
                    // end. The segment is then turned a quarter turn about the circle normal
                    // around its midpoint, so the text runs radially.
                    line.Extend(0.5 * (width - textHeight), 0.5 * (width - textHeight));
                    line.Transform(Transform.Rotation(0.5 * Math.PI, guide.Normal, line.PointAt(0.5)));

                    this.AddText(new RotatingText3D(line, text, size));
                    this.AddArc(new Arc(arc.StartPoint, arc.TangentAt(arc.StartAngle), tS));
                    this.AddArc(new Arc(arc.EndPoint, -arc.TangentAt(arc.EndAngle), pE));
                    this.AddPart(new RotatingArrow(new Line(arc.StartPoint, arc.TangentAt(arc.StartAngle)), size, false));
                    this.AddPart(new RotatingArrow(new Line(arc.EndPoint, -arc.TangentAt(arc.EndAngle)), size, false));
                }
                else if (DimensionUtility.TotalWidth(0, size, 2, size) < 1.05 * arc.Length)
                {
                    // Third attempt, used when only the arrows fit: the label starts one size
                    // outward from the arc midpoint along the radial direction, and the whole arc
                    // is drawn.
                    var tm = arc.MidPoint - guide.Center;
                    tm.Unitize();
                    var line = new Line(arc.MidPoint + size * tm, tm);
                    this.AddText(new RotatingText3D(line, text, size));
                    this.AddArc(arc);
                    this.AddPart(new RotatingArrow(new Line(arc.StartPoint, arc.TangentAt(arc.StartAngle)), size, false));
                    this.AddPart(new RotatingArrow(new Line(arc.EndPoint, -arc.TangentAt(arc.EndAngle)), size, false));
                }
                else
                {
                    // Last resort: the label goes outside the arc, with straight lines and outward
                    // arrows as in the vertex constructor.
                    DimensionUtility.ExteriorText(arc, width, size, out Point3d tS, out Point3d tE, out Point3d pS, out Point3d pE);

                    this.AddArc(arc);
                    this.AddLine(new Line(tS, arc.StartPoint));
                    this.AddLine(new Line(tE, arc.EndPoint));

                    this.AddArrow(arc.StartPoint, tS - arc.StartPoint, size, false);
                    this.AddArrow(arc.EndPoint, tE - arc.EndPoint, size, false);

                    this.AddText(new RotatingText3D(new Line(pS, pE), text, size));
                }
            }
        }

        /// <summary>
        /// Dimensions an existing arc by drawing the measuring arc at the guide radius plus offset;
        /// a negative offset pulls it inward.
        /// </summary>
        public AngleDimension(Arc guide, double offset, string text, double size)
        {
            Format = text;

            text = String.Format(text, RhinoMath.ToDegrees(guide.Angle), guide.Angle);
            size = Math.Abs(size);
            // The native dimension is built from the guide and offset before the radius check, so
            // it exists even when the drawn parts are skipped.
            _dim = new AngularDimension(guide, offset);
            _dim.TextHeight = size;
            _dim.TextFormula = text;

            // Arc is a value type, so growing the radius of this copy leaves guide unchanged, and
            // guide keeps supplying the start points of the extension lines.
            Arc arc = guide; arc.Radius += offset;

            // An offset that brings the radius to zero or below stops before any lines are drawn.
            if (arc.Radius <= RhinoMath.ZeroTolerance)
                return;

            this.AddLine(new Line(guide.StartPoint, arc.StartPoint), 0, 0.5 * size);
            this.AddLine(new Line(guide.EndPoint, arc.EndPoint), 0, 0.5 * size);

            var width = DimensionUtility.TextWidth(text, size);
            if (DimensionUtility.TotalWidth(width, size, 2, size) < 0.9 * arc.Length)
            {
                DimensionUtility.InteriorText(arc, width, size, out Point3d textS, out Point3d textE, out Point3d tangS, out Point3d tangE);
                this.AddText(new RotatingText3D(new Line(textE, tangS), text, size));
                this.AddArc(new Arc(arc.StartPoint, arc.TangentAt(arc.StartAngle), textS));
                this.AddArc(new Arc(arc.EndPoint, -arc.TangentAt(arc.EndAngle), tangE));
                this.AddPart(new RotatingArrow(new Line(arc.StartPoint, arc.TangentAt(arc.StartAngle)), size, false));
                this.AddPart(new RotatingArrow(new Line(arc.EndPoint, -arc.TangentAt(arc.EndAngle)), size, false));
            }
            else
            {
                // The same radial-text and arrows-only fallbacks as in the circle constructor
                // follow, rotated about the guide plane's normal.
                double textHeight = DimensionUtility.TextHeight(text, size);
                if (DimensionUtility.TotalWidth(textHeight, size, 2, size) < 0.9 * arc.Length)
                {
                    DimensionUtility.InteriorText(arc, textHeight, size, out Point3d textS, out Point3d textE, out Point3d tangS, out Point3d tangE);
                    var line = new Line(textE, tangS);
                    line.Extend(0.5 * (width - textHeight), 0.5 * (width - textHeight));
                    line.Transform(Transform.Rotation(0.5 * Math.PI, guide.Plane.ZAxis, line.PointAt(0.5)));

                    this.AddText(new RotatingText3D(line, text, size));
                    this.AddArc(new Arc(arc.StartPoint, arc.TangentAt(arc.StartAngle), textS));
                    this.AddArc(new Arc(arc.EndPoint, -arc.TangentAt(arc.EndAngle), tangE));
                    this.AddPart(new RotatingArrow(new Line(arc.StartPoint, arc.TangentAt(arc.StartAngle)), size, false));
                    this.AddPart(new RotatingArrow(new Line(arc.EndPoint, -arc.TangentAt(arc.EndAngle)), size, false));
                }
                else if (DimensionUtility.TotalWidth(0, size, 2, size) < 1.05 * arc.Length)
                {
                    // The radial direction comes from the guide center, which the offset arc
                    // shares.
                    var t = arc.MidPoint - guide.Center;
                    t.Unitize();
                    var line = new Line(arc.MidPoint + size * t, t);
                    this.AddText(new RotatingText3D(line, text, size));
                    this.AddArc(arc);
                    this.AddPart(new RotatingArrow(new Line(arc.StartPoint, arc.TangentAt(arc.StartAngle)), size, false));
                    this.AddPart(new RotatingArrow(new Line(arc.EndPoint, -arc.TangentAt(arc.EndAngle)), size, false));
                }
                else
                {
                    DimensionUtility.ExteriorText(arc, width, size, out Point3d textS, out Point3d textE, out Point3d tangS, out Point3d tangE);

                    this.AddArc(arc);
                    this.AddLine(new Line(textS, arc.StartPoint));
                    this.AddLine(new Line(textE, arc.EndPoint));

                    this.AddArrow(arc.StartPoint, textS - arc.StartPoint, size, false);
                    this.AddArrow(arc.EndPoint, textE - arc.EndPoint, size, false);

                    this.AddText(new RotatingText3D(new Line(tangS, tangE), text, size));
                }
            }
        }

        public override AnnotationBase RhinoDimension => this._dim;

        /// <summary>
        /// Adds the native angular dimension when one was created; otherwise it reports false with
        /// an empty id.
        /// </summary>
        public override bool BakeGeometry(RhinoDoc doc, ObjectAttributes att, out Guid obj_guid)
        {
            if (this._dim == null)
            {
                obj_guid = Guid.Empty;
                return false;
            }

            obj_guid = doc.Objects.AddAngularDimension(this._dim, att);
            return true;
        }
    }
}
