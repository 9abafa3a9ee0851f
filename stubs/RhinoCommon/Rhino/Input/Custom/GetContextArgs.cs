// Stand-in for the host's arguments of a get-context callback: the call count, and the point or result the callback gives the pick.
namespace Rhino.Input.Custom
{
  public class GetContextArgs
  {
    internal GetContextArgs(int callCount) { CallCount = callCount; }
    /// <summary>How many times the callback was called in this get context before.</summary>
    public int CallCount { get; }
    /// <summary>The point given to the pick, or Unset.</summary>
    public Geometry.Point3d Point { get; private set; } = Geometry.Point3d.Unset;
    /// <summary>The result given to the pick (NoResult when none).</summary>
    public GetResult Result { get; private set; } = GetResult.NoResult;
    public void SetPoint(Geometry.Point3d point) { Point = point; Result = GetResult.Point; }
    public void SetGetResult(GetResult result) { Result = result; }
  }
}
