// Stand-in for the host's account of what a solid Boolean did to one result.
namespace Rhino.Geometry
{
  public enum BrepBooleanOutcome
  {
    /// <summary>The result is an input as it was: nothing of the other set reached it.</summary>
    Unchanged = 0,
    /// <summary>The result was cut, trimmed or merged.</summary>
    Modified = 1,
  }
}
