/*
 * Presents the platform's text output as a write-only Stream, so code that writes bytes can send
 * text to the platform's normal or error writer. The two factory methods choose the target, and
 * the constructor binds it once. Each Write decodes its bytes as UTF-8 and passes the string on at
 * once. Reading, seeking and length are not supported.
 */
using System;
using System.IO;
using System.Text;

namespace Rhino.Runtime.Code.Execution
{
    public class PlatformStream : Stream
    {
        #region Members

        protected readonly Action<string> m_writer;
        protected readonly bool m_errorStream;

        #endregion
        #region Creation

        public static PlatformStream CreateOutput() => new PlatformStream();
        public static PlatformStream CreateError() => new PlatformStream(true);

        #endregion
        #region Constructors

        protected PlatformStream(bool errorStream = false)
        {
            m_errorStream = errorStream;
            // The writer is chosen once here, so a stream never switches between the normal and
            // the error output.
            m_writer = m_errorStream ? (Action<string>)RhinoCode.Platforms.WriteError : RhinoCode.Platforms.Write;
        }

        #endregion
        #region Overrides

        public override bool CanWrite => true;
        public override bool CanRead => false;
        public override bool CanSeek => false;
        /// <summary>
        /// Length and Position throw because the stream has no backing store to measure.
        /// </summary>
        public override long Length => throw new NotSupportedException();
        public override long Position
        {
            get => throw new NotSupportedException();
            set => throw new NotSupportedException();
        }

        public override void Write(byte[] buffer, int offset, int count)
        {
            // Every call is decoded on its own, so a multi-byte UTF-8 character comes out intact
            // only if all its bytes arrive in the same call.
            m_writer(Encoding.UTF8.GetString(buffer, offset, count));
        }
        /// <summary>
        /// Nothing is buffered, so there is nothing to flush.
        /// </summary>
        public override void Flush() { }

        public override long Seek(long offset, SeekOrigin origin)
        {
            throw new NotSupportedException();
        }
        public override void SetLength(long value)
        {
            throw new NotSupportedException();
        }
        public override int Read(byte[] buffer, int offset, int count)
        {
            throw new NotSupportedException();
        }

        #endregion
    }
}
