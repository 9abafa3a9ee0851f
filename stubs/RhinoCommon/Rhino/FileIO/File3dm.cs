// Stand-in for the host's model-file (.3dm) reader and writer.
namespace Rhino.FileIO
{
  public class File3dm
  {
    /// <summary>The annotation styles of a model file, or null when the file cannot be read: the stand-in has no reader for the model-file format, so every file counts as unreadable.</summary>
    public static DocObjects.DimensionStyle[] ReadDimensionStyles(string path) { return null; }
  }
}
