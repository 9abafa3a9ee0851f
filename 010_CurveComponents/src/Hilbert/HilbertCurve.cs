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
                          new int[] {9, 9, 9, 9},
                          new int[] {9, 9, 9, 9},
                          new int[] {9, 9, 9, 9},
                          new int[] {9, 9, 9, 9}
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
            subdivide(x, y);
        }
    }
}
