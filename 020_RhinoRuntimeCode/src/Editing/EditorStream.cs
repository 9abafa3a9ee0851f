using System;
using System.Text;

using Rhino.Runtime.Code.Execution;

namespace Rhino.Runtime.Code.Editing
{
  /// <summary>
  /// Default Editor stream for redirecting stdio, stdout, stderr
  /// </summary>
  public class EditorStream : RunContextStream
  {
    /// <summary>
    /// Platform write
    /// </summary>
    protected readonly Action<string> m_platformWriter;
    /// <summary>
    /// Write to the platform?
    /// </summary>
    protected readonly bool m_platformWrite;
    /// <summary>
    /// True if this stream carries error output
    /// </summary>
    protected readonly bool m_errorStream;

    /// <summary>
    /// Create new Editor stream
    /// </summary>
    /// <param name="platformWrite">True to redirect to platform</param>
    /// <param name="errorStream">True to write to the platform's error output</param>
    public EditorStream(
      bool platformWrite, bool errorStream = false)
    {
      // When false, text is still passed to the base stream but never reaches the platform.
      m_platformWrite = platformWrite;
      // The platform writer is chosen once, here. An error stream sends text to WriteError and any
      // other stream to Write, so the choice cannot change during the stream's lifetime.
      m_platformWriter = errorStream ? RhinoCode.Platforms.WriteError : RhinoCode.Platforms.Write;
      m_errorStream = errorStream;
    }

    /// <inheritdoc />
    public override void Write(byte[] buffer, int offset, int count)
    {
      // The base stream receives the raw bytes before the decoded text is forwarded.
      base.Write(buffer, offset, count);
      Write(Encoding.UTF8.GetString(buffer, offset, count));
    }

    /// <summary>
    /// Write text
    /// </summary>
    /// <param name="text">Text to write</param>
    protected virtual void Write(string text)
    {
      // Subclasses can override this to route the text elsewhere.
      if (m_platformWrite) m_platformWriter(text);
    }
  }
}
