// Stand-in for the host's file reference status.
namespace Rhino.FileIO
{
  public enum FileReferenceStatus
  {
    Unknown = 0,
    FileFound = 1,
    FileNotFound = 2,
  }
}
