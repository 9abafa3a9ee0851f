using Rhino;
using Rhino.Geometry;

namespace Commands.Commands.PointDeviationCommand
{
  /// <summary>
  /// Contains a mutable point on a geometry object definition.
  /// </summary>
  internal class PointOnGeometry
  {
    /// <summary>
    /// A unique object model identifier.
    /// </summary>
    public int ObjInd;

    /// <summary>
    /// The closest point.
    /// </summary>
    public Point3d ClosestPoint;

    /// <summary>
    /// A component index if any was computed.
    /// </summary>
    public ComponentIndex Ci;

    /// <summary>
    /// Classic or NURBS surface 's' parameter.
    /// </summary>
    public double S;

    /// <summary>
    /// Classic or NURBS surface 't' parameter.
    /// </summary>
    public double T;

    /// <summary>
    /// SubD 'u' parameter.
    /// </summary>
    public double U;

    /// <summary>
    /// SubD 'v' parameter.
    /// </summary>
    public double V;

    /// <summary>
    /// SubD component parameter.
    /// </summary>
    public SubDComponentParameter SubDParameter;

    /// <summary>
    /// The surface normal at ClosestPoint.
    /// </summary>
    public Vector3d Normal;

    /// <summary>
    /// Sets default members.
    /// </summary>
    public PointOnGeometry()
    {
      // -1 marks the holder as not yet bound to any object, so readers must check it before using
      // it as an index.
      ObjInd = -1;
      ClosestPoint = Point3d.Unset;
      Ci = default;
      // All four parameters start unset because only one pair (S,T for surfaces or U,V for SubD)
      // is ever filled for a given geometry.
      S = T = U = V = RhinoMath.UnsetValue;
      SubDParameter = SubDComponentParameter.Unset;
      Normal = Vector3d.Unset;
    }
  }
}
