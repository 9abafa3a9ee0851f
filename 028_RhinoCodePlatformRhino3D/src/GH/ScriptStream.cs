/*
 * Keeps every written byte in memory and copies each write to an optional second stream. The kept
 * bytes can be read back as text decoded with TextEncoding, which is UTF-8 by default.
 */
using System.IO;
using System.Text;

namespace RhinoCodePlatform.Rhino3D.GH
{
  public sealed class ScriptStream : MemoryStream
  {
    private readonly Stream _other;

    public Encoding TextEncoding { get; set; } = Encoding.UTF8;

    public ScriptStream(Stream other = null)
    {
      _other = other;
    }

    public string Contents => TextEncoding.GetString(ToArray());

    public void Reset() => SetLength(0);

    public override void Write(byte[] buffer, int offset, int count)
    {
      if (CanWrite)
        base.Write(buffer, offset, count);

      if (_other?.CanWrite ?? false)
        _other?.Write(buffer, offset, count);
    }

    /// <summary>
    /// The second stream is only flushed here, never disposed, so whoever passed it in still owns
    /// it.
    /// </summary>
    protected override void Dispose(bool disposing)
    {
      if (disposing)
      {
        // Flush the receiving stream before disposing
        _other?.Flush();
      }

      base.Dispose(disposing);
    }
  }
}
