/*
 * Adds a Point3d to an untyped right operand: a point, Vector3d or Vector3f goes through the
 * matching Point3d addition operator.
 */
using Rhino.Geometry;

namespace RhinoCodePlatform.Rhino3D.Languages
{
    public static class TelteRaPython3Extension
    {
        public static object Point3d_Point3d__add__(Point3d left, object right)
        {
            if (right is Point3d pt3d)
                return left + pt3d;

            if (right is Vector3d v3d)
                return left + v3d;

            if (right is Vector3f v3f)
                return left + v3f;

            // Any other operand, including null, gives null.
            return null;
        }
    }
}
