// Stand-in for the host's subdivision component parameter: which part of the subdivision object a point lies on.
namespace Rhino.Geometry
{
  public struct SubDComponentParameter
  {
    public SubDComponentParameter(ComponentIndex componentIndex) { ComponentIndex = componentIndex; }
    public ComponentIndex ComponentIndex { get; }
    /// <summary>The point on the control net the parameter was found at.</summary>
    internal Point3d m_point;
    public static SubDComponentParameter Unset => new SubDComponentParameter(ComponentIndex.Unset) { m_point = Point3d.Unset };
    public bool IsSet => ComponentIndex.ComponentIndexType != ComponentIndexType.InvalidType;
  }
}
