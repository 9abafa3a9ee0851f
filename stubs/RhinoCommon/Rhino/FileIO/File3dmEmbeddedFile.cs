// Stand-in for a file embedded in a model file: its name and the bytes it takes in the model file.
namespace Rhino.FileIO
{
  public class File3dmEmbeddedFile
  {
    internal File3dmEmbeddedFile(string filename, ulong length) { Filename = filename; Length = length; CompressedLength = length; }
    public string Filename { get; }
    public ulong Length { get; }
    public ulong CompressedLength { get; }
  }
}
