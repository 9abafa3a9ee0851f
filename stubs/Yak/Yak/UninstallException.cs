// Stand-in for the package manager client's error when a package's files could not all be removed.
namespace Yak
{
  public class UninstallException : YakException
  {
    public UninstallException(string message) : base(message) { }
  }
}
