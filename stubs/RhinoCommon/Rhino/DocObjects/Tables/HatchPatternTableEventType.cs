// Stand-in for the host's kinds of hatchpattern table change.
namespace Rhino.DocObjects.Tables
{
  public enum HatchPatternTableEventType
  {
    Added = 0,
    Deleted = 1,
    Undeleted = 2,
    Modified = 3,
    Sorted = 4,
    Current = 5
  }
}
