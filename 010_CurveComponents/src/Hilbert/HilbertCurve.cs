using System;
using System.Collections.Generic;

using Rhino.Geometry;


namespace Hilbert
{
    class HilbertCurve
    {
        /// <summary>
        /// Delegate type for Hilbert subdivision. The boolean return value will tell the 
        /// caller if the subdivision is still in bounds.
        /// </summary>
        public delegate Boolean SubdivisionDelegate(Interval x, Interval y);

        /// <summary>
        /// Each row is a permutation of the quadrant indices 0 to 3.
        /// </summary>
        readonly int[][] order = {
                          new int[] {0, 2, 3, 1},
                          new int[] {3, 2, 0, 1},
                          new int[] {3, 1, 0, 2},
                          new int[] {0, 1, 3, 2}
                      };

        readonly int[][] tilt = {
                          new int[] {3, 0, 0, 1},
                          new int[] {2, 1, 1, 0},
                          new int[] {1, 2, 2, 3},
                          new int[] {0, 3, 3, 2}
                      };

        public List<Point3d> Hilbert(Interval x, Interval y, SubdivisionDelegate subdivide)
        {
            // IsSingleton means both ends are equal, so a zero-width domain is rejected before any
            // subdivision runs.
            if (x.IsSingleton)
                throw new InvalidOperationException("X domain must be non-zero");

           if (y.IsSingleton)
                throw new InvalidOperationException("Y domain must be non-zero");
            
           // This is checked up front because the recursive overload invokes the delegate
           // unconditionally.
           if (subdivide == null)
                throw new ArgumentNullException("subdivider");

            List<Point3d> points = new List<Point3d>();
            // The recursion starts at tilt 0 and appends into this one shared list, so the points
            // come back in traversal order.
            Hilbert(x, y, subdivide, 0, points);

            return points;
        }

        private void Hilbert(Interval x, Interval y, SubdivisionDelegate subdivide, int tilt, List<Point3d> points)
        {
            // A cell the delegate does not subdivide adds its centre.
            if (!subdivide(x, y))
            {
                points.Add(new Point3d(x.Mid, y.Mid, 0.0));
                return;
            }

            // Quadrant index: bit 0 picks the right half of x, bit 1 the upper half of y. Each
            // quadrant is visited in the order of this tilt and walked with its own tilt.
            for (int k = 0; k < 4; k++)
            {
                int q = order[tilt][k];
                Interval qx = (q & 1) == 0 ? new Interval(x.T0, x.Mid) : new Interval(x.Mid, x.T1);
                Interval qy = (q & 2) == 0 ? new Interval(y.T0, y.Mid) : new Interval(y.Mid, y.T1);
                Hilbert(qx, qy, subdivide, this.tilt[tilt][k], points);
            }
        }
    }
}
