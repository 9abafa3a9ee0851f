// Stand-in for the host's model-file (.3dm) reader and writer.
namespace Rhino.FileIO
{
  public class File3dm : System.IDisposable
  {
    public File3dm() { }
    public File3dmSettings Settings { get; } = new File3dmSettings();
    public File3dmLayerTable AllLayers { get; } = new File3dmLayerTable();
    public File3dmObjectTable Objects { get; } = new File3dmObjectTable();
    public File3dmStringTable Strings { get; } = new File3dmStringTable();
    /// <summary>Writes the model to the path: the stand-in has no writer for the model-file format, so nothing is written (false).</summary>
    public bool Write(string path, File3dmWriteOptions options) { return false; }
    public void Dispose() { }
    /// <summary>The annotation styles of a model file, or null when the file cannot be read: the stand-in has no reader for the model-file format, so every file counts as unreadable.</summary>
    public static DocObjects.DimensionStyle[] ReadDimensionStyles(string path) { return null; }
  }
}
