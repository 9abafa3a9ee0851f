/*
 * Two exceptions derived from EnvironException, each building its message by appending a fixed
 * phrase to the given path.
 */
namespace Rhino.Runtime.Code.Environments
{
  public class InvalidLibraryException : EnvironException
  {
    /// <inheritdoc />
    public InvalidLibraryException(string path) : base(path + " is not supported in this runtime") { }
  }

  public class InvalidLibraryFileException : EnvironException
  {
    /// <inheritdoc />
    public InvalidLibraryFileException(string path) : base(path + " is not an assembly file") { }
  }
}
