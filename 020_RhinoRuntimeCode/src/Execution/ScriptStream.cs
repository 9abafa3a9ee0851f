using System;
using System.IO;
using System.Text;

namespace Rhino.Runtime.Code.Execution
{
    /// <summary>
    /// A read-write <see cref="Stream"/> for use with <see cref="ILanguage.Execute(System.IO.Stream, Code, Parameters)"/>.
    /// The default text encoding is UTF8.
    /// </summary>
    public class ScriptStream : MemoryStream
    {
        /// <summary>
        /// The encoding used for retrieving encoded text from the underlying <see cref="MemoryStream"/>.
        /// </summary>
        public Encoding TextEncoding { get; set; } = Encoding.UTF8;

        /// <summary>
        /// Retrieves contents of this stream as a string decoded using the <see cref="TextEncoding"/>.
        /// </summary>
        /// <returns>String decoded from this stream using <see cref="TextEncoding"/>.</returns>
        public string GetContents()
        {
            // Flush on a MemoryStream writes nothing; ToArray copies the whole buffer regardless
            // of Position.
            this.Flush();
            // TextEncoding is read at call time, so changing it affects later decodes of already
            // written bytes.
            return this.TextEncoding.GetString(this.ToArray());
        }

        /// <summary>
        /// Reset (empty) this stream.
        /// </summary>
        public virtual void Reset()
        {
            // Position is left where it was; SetLength clamps it to the new length of 0.
            this.SetLength(0);
        }

        /// <inheritdoc/>
        public override void Write(byte[] buffer, int offset, int count)
        {
            // Writes after disposal are silently dropped instead of throwing, because CanWrite is
            // false once disposed.
            if (this.CanWrite)
                base.Write(buffer, offset, count);
        }

        /// <inheritdoc/>
        protected override void Dispose(bool disposing)
        {
            // Flush is only called while still writable, so disposing twice does not touch a
            // closed stream.
            if (disposing && this.CanWrite)
                base.Flush();

            base.Dispose(disposing);
        }

        /// <summary>
        /// This stream does not support <see cref="Stream.Read(byte[], int, int)"/>.
        /// Result is always <c>false</c>.
        /// </summary>
        public override bool CanRead => false;

        /// <summary>
        /// Not supported by <see cref="ScriptStream"/>.
        /// </summary>
        /// <param name="buffer">Not used.</param>
        /// <param name="offset">Not used.</param>
        /// <param name="count">Not used.</param>
        /// <returns>Nothing, will throw <see cref="NotSupportedException"/>.</returns>
        public override int Read(byte[] buffer, int offset, int count)
        {
            throw new NotSupportedException();
        }
    }
}
