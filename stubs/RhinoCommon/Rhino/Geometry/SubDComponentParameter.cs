// Stand-in for the host's subdivision component parameter: which part of the subdivision object a point lies on.
namespace Rhino.Geometry
{
  public struct SubDComponentParameter
  {
    public SubDComponentParameter(ComponentIndex componentIndex) { ComponentIndex = componentIndex; }
    public ComponentIndex ComponentIndex { get; }
  }
}
