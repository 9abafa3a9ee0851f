/*
 * Draws a leader: a line with an arrow and, when text is given, a label just past the line's end
 * that can show the start point's coordinates. BakeGeometry turns the first line into a Rhino
 * leader carrying that label.
 */
using Rhino;
using Rhino.DocObjects;
using Rhino.Geometry;
using System;
using System.Collections.Generic;
using System.Linq;

namespace DimensionComponents
{
    public class MarkerDimension : AbstractDimension
    {
        public MarkerDimension(Line line, string text, double size)
        {
            Format = text;

            if (line.Length < size)
                line = new Line(line.From, line.UnitTangent * size);

            this.AddLine(line);
            this.AddPart(new RotatingArrow(line, size, false));

            if (!String.IsNullOrWhiteSpace(text))
            {
                Vector3d tan = line.UnitTangent;
                // {0}, {1} and {2} receive the X, Y and Z of the start point.
                text = string.Format(text, line.FromX, line.FromY, line.FromZ);
                this.AddText(new RotatingText3D(new Line(line.To + tan * DimensionUtility.GapSize(size), tan), text, size));
            }
        }

        public override bool BakeGeometry(RhinoDoc doc, ObjectAttributes att, out Guid obj_guid)
        {
            if (att == null)
                att = doc.CreateDefaultAttributes();

            // Index 1 relies on the arrow being added before the text; with blank text there is no
            // second part and the leader gets empty text.
            string text = (this._parts.ElementAtOrDefault(1) as RotatingText3D)?.Text ?? string.Empty;
            Plane plane = Plane.WorldXY;
            // The plane is turned so its X axis follows the line and is then based at the line's
            // start. The start therefore maps to (0,0), and the end lies on the X axis at the
            // line's length.
            plane.Transform(Transform.Rotation(plane.XAxis, this._lines[0].Direction, plane.Origin));
            plane.Origin = this._lines[0].From;
            List<Point2d> pts = new List<Point2d>();
            plane.ClosestParameter(this._lines[0].From, out double u, out double v);
            pts.Add(new Point2d(u, v));
            plane.ClosestParameter(this._lines[0].To, out u, out v);
            pts.Add(new Point2d(u, v));

            obj_guid = doc.Objects.AddLeader(text, plane, pts, att);
            return true;
        }
    }
}
