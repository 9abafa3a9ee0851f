// Stand-in for the host's archive modes.
namespace Rhino.FileIO
{
  public enum BinaryArchiveMode
  {
    Unknown = 0,
    Read = 1,
    Write = 2,
    ReadWrite = 3,
    Read3dm = 5,
    Write3dm = 6
  }
}
