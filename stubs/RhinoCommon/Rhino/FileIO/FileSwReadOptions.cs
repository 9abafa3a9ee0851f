// Stand-in for the host's SolidWorks import options.
namespace Rhino.FileIO
{
  public class FileSwReadOptions
  {
  }
}
