// Stand-in for the host's kinds of instancedefinition table change.
namespace Rhino.DocObjects.Tables
{
  public enum InstanceDefinitionTableEventType
  {
    Added = 0,
    Deleted = 1,
    Undeleted = 2,
    Modified = 3,
    Sorted = 4
  }
}
