// Stand-in for the host's kinds of material table change.
namespace Rhino.DocObjects.Tables
{
  public enum MaterialTableEventType
  {
    Added = 0,
    Deleted = 1,
    Undeleted = 2,
    Modified = 3,
    Sorted = 4,
    Current = 5
  }
}
