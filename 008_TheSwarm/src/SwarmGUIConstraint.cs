/*
 * Base for objects that adjust a given point through Constrain.
 */
using Rhino.Geometry;

namespace TheSwarm
{
    abstract class SwarmGUIConstraint
    {
        internal abstract Point3d Constrain(Point3d pt);
    }
}
