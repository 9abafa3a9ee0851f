// Stand-in for the options of writing a model file.
namespace Rhino.FileIO
{
  public class File3dmWriteOptions
  {
    /// <summary>The file version to write (0: the current one).</summary>
    public int Version { get; set; }
  }
}
