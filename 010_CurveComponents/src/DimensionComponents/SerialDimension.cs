/*
 * Marks a set of points along a reference line. Each point is projected and gets a tick and a
 * label, and every label after the first reports distances measured from the first point. Points
 * are visited in order of how close their projections are to the first projection, each receiving
 * an arrow, and the main line covers the span of all projections.
 */
using Rhino;
using Rhino.Geometry;
using System;
using System.Collections.Generic;

namespace DimensionComponents
{
    public class SerialDimension : AbstractDimension
    {
        public SerialDimension(Line line, IEnumerable<Point3d> points, string text, double size)
        {
            Format = text;

            var length = line.Length;
            if (length < RhinoMath.ZeroTolerance)
                return;

            var ps = new List<Point3d>(points);
            var pLine = new List<Point3d>(ps.Count);
            if (ps.Count == 0)
                return;

            // The interval starts at the first point's parameter and grows to cover every
            // projection.
            var t0 = line.ClosestParameter(ps[0]);
            var interval = new Interval(t0, t0);

            foreach (var p in ps)
            {
                var t = line.ClosestParameter(p);
                interval.Grow(t);
                pLine.Add(line.PointAt(t));
            }

            var p0 = ps[0];
            var pA = pLine[0];
            // The first point is the reference: it is removed from both lists, and its label
            // formats both values as zero.
            ps.RemoveAt(0); pLine.RemoveAt(0);
            var l = new Line(p0, pA);
            this.AddLine(l, 0, 0.5 * size);
            l = OffsetLine(l, size, 10);
            this.AddText(new RotatingText3D(l, String.Format(text, 0d, 0d), size));
            // The dot's size is 15% of size.
            this.AddPart(new RotatingDot(pA, 0.15 * size));

            // If every point projects to the same parameter, only the first point's tick, label
            // and dot are drawn.
            if (interval.IsSingleton)
                return;

            l = new Line(line.PointAt(interval.T0), line.PointAt(interval.T1));
            this.AddLine(l);

            while (true)
            {
                var i = 0;
                // NearestPoint is skipped when one point is left, since index 0 is the only
                // choice. Both lists shrink together on each pass, which ends the loop.
                if (ps.Count == 0)
                    break;
                else if (ps.Count > 1)
                    i = NearestPoint(pA, pLine);

                var p1 = ps[i];
                var pB = pLine[i];

                ps.RemoveAt(i); pLine.RemoveAt(i);

                var t1 = line.ClosestParameter(pB);
                // {0} is the distance between projections measured from the first projection; {1}
                // is the distance between original points measured from the first point.
                var str = String.Format(text, pA.DistanceTo(pB), p0.DistanceTo(p1));

                var tick = new Line(p1, pB);
                this.AddLine(tick, 0, 0.5 * size);
                tick = OffsetLine(tick, size, 10);
                this.AddText(new RotatingText3D(tick, str, size));

                // The arrow direction depends on whether this projection lies past the first in
                // the line's parameter. For one further along, it points back along l toward the
                // first point's side.
                if (t0 < t1)
                    this.AddArrow(pB, -l.Direction, size, false);
                else
                    this.AddArrow(pB, l.Direction, size, false);
            }
            return;
        }

        /// <summary>
        /// Returns a segment of the given length that starts offset past line.To and continues in
        /// the line's direction. A tick from (0,5,0) to (0,0,0) with offset 1 and length 10 gives
        /// (0,-1,0) to (0,-11,0). A zero-length line comes back unchanged.
        /// </summary>
        private Line OffsetLine(Line line, double offset, double length)
        {
            var d = line.Direction;

            if (d.IsZero)
                return line;

            d.Unitize();

            return new Line(line.To + d * offset, line.To + d * (offset + length));
        }

        /// <summary>
        /// Scans linearly for the closest point; ties keep the earlier index, and an empty list
        /// returns -1.
        /// </summary>
        private int NearestPoint(Point3d basePoint, List<Point3d> points)
        {
            var distance = double.MaxValue;
            var id = -1;

            for (int i = 0; i < points.Count; i++)
            {
                var currDist = points[i].DistanceTo(basePoint);
                if (currDist < distance)
                {
                    distance = currDist;
                    id = i;
                }
            }

            return id;
        }
    }
}
