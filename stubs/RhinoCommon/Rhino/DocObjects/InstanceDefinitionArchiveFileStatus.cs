// Stand-in for the host's status of a linked block definition's source file.
namespace Rhino.DocObjects
{
  public enum InstanceDefinitionArchiveFileStatus
  {
    LinkedFileNotReadable = -3,
    LinkedFileNotFound = -2,
    LinkedFileIsDifferent = -1,
    NotALinkedInstanceDefinition = 0,
    LinkedFileIsUpToDate = 1,
    LinkedFileIsNewer = 2,
    LinkedFileIsOlder = 3,
  }
}
