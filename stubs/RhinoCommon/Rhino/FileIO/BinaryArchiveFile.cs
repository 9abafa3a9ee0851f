// Stand-in for the host's archive file: opens a file for its archive reader (the chunks of a model file).
using System.IO;

namespace Rhino.FileIO
{
  public class BinaryArchiveFile : System.IDisposable
  {
    readonly string m_path;
    readonly BinaryArchiveMode m_mode;
    FileStream m_stream;

    public BinaryArchiveFile(string filename, BinaryArchiveMode mode) { m_path = filename; m_mode = mode; }
    public BinaryArchiveReader Reader { get; private set; }

    /// <summary>Opens the file for reading; false when it cannot be opened (writing archives is not modelled).</summary>
    public bool Open()
    {
      if (m_mode != BinaryArchiveMode.Read && m_mode != BinaryArchiveMode.Read3dm) return false;
      try { m_stream = File.OpenRead(m_path); }
      catch (System.Exception e) when (e is IOException || e is System.UnauthorizedAccessException || e is System.ArgumentException || e is System.NotSupportedException) { return false; }
      Reader = new BinaryArchiveReader(m_stream);
      return true;
    }
    public void Close() { m_stream?.Dispose(); m_stream = null; Reader = null; }
    public void Dispose() { Close(); }
  }
}
