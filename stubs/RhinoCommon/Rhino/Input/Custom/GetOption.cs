// Stand-in for the host's option getter.
namespace Rhino.Input.Custom
{
  public class GetOption : GetBaseClass
  {
    public GetOption() { }
    public GetResult Get() { return Read(item => GetResult.NoResult); }
    /// <summary>The point typed when points are accepted.</summary>
    public Geometry.Point3d Point() { return m_point; }
  }
}
