/*
 * A two-dimensional point whose coordinates are compared within a tolerance of 0.000001 on each
 * axis. The == operator, != and Equals all treat two vertices as equal when both coordinate
 * differences fall inside that tolerance. CompareTo orders vertices by X and then by Y, using the
 * same kind of tolerance.
 */
using System;

using System.Drawing;

namespace GH_Util.MetaBall
{
    public class GH_Vertex:IComparable<GH_Vertex>
    {
        public double X;
        public double Y;

        public GH_Vertex()
        {
            
        }

        public GH_Vertex(double vx,double vy)
        {
            X = vx;
            Y = vy;
        }

        public GH_Vertex(PointF pt)
        {
            X = pt.X;
            Y = pt.Y;
        }

        public GH_Vertex(GH_Vertex other)
        {
            X = other.X;
            Y = other.Y;
        }

        public static bool operator ==(GH_Vertex A, GH_Vertex B)
        {
            // Casting to object makes these null checks use reference comparison instead of
            // calling this operator again. Two nulls count as equal, and one null counts as
            // unequal.
            if ((object)A == null && (object)B == null)
            {
                return true;
            }
            else if ((object)A == null || (object)B == null)
            {
                return false;
            }
            else
            {
                // Example: A.X = 1.0000005 and B.X = 1.0 pass both X checks, but A.X = 1.000002
                // fails the second one and returns false.
                if (A.X < B.X - 0.000001)
                {
                    return false;
                }

                if (A.X > B.X + 0.000001)
                {
                    return false;
                }

                if (A.Y < B.Y - 0.000001)
                {
                    return false;
                }

                if (A.Y > B.Y + 0.000001)
                {
                    return false;
                }

                return true;
            }
        }

        public static bool operator !=(GH_Vertex A, GH_Vertex B)
        {
            return !(A == B);
        }

        public override int GetHashCode()
        {
            // Equality allows a tolerance and is not transitive, so no hash derived from the
            // coordinates can agree with it for every pair; all vertices share one hash code.
            return 0;
        }

        public override bool Equals(object obj)
        {
            if (obj == null)
            {
                return false;
            }
            GH_Vertex other = obj as GH_Vertex;
            if (other == null)
            {
                return false;
            }

            // Deferring to == keeps Equals and the operator in agreement.
            return (this == other);
        }

        /// <summary>
        /// Because this is an explicit implementation, it is reached only through the
        /// IComparable&lt;GH_Vertex&gt; interface, as the default comparer of a sort does. X
        /// decides the order first, and Y breaks ties.
        /// </summary>
        int IComparable<GH_Vertex>.CompareTo(GH_Vertex other)
        {
            if (X<other.X-0.000001f)
            {
                return -1;
            }

            if (X>other.X+0.000001f)
            {
                return 1;
            }

            if (Y<other.Y-0.000001f)
            {
                return -1;
            }

            if (Y>other.Y+0.000001f)
            {
                return 1;
            }

            return 0;
        }
    }
}
