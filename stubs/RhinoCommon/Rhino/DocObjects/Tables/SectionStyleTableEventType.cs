// Stand-in for the host's kinds of sectionstyle table change.
namespace Rhino.DocObjects.Tables
{
  public enum SectionStyleTableEventType
  {
    Added = 0,
    Deleted = 1,
    Undeleted = 2,
    Modified = 3,
    Sorted = 4,
    Current = 5
  }
}
