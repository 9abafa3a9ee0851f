// Stand-in for the host's kinds of group table change.
namespace Rhino.DocObjects.Tables
{
  public enum GroupTableEventType
  {
    Added = 0,
    Deleted = 1,
    Undeleted = 2,
    Modified = 3,
    Sorted = 4
  }
}
