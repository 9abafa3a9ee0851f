using System;
using System.Collections.Generic;
using System.Text;
using Rhino.Runtime.Code.Diagnostics;

namespace Rhino.Runtime.Code
{
    /// <summary>
    /// Represents an error when compiling <see cref="Code"/>.
    /// </summary>
    public class CompileException : CodeException
    {
        /// <summary>
        /// Gets the collection of compile errors.
        /// </summary>
        public IEnumerable<Diagnostic> Diagnostics { get; } = new List<Diagnostic>();

        /// <summary>
        /// Initializes a new instance of the <see cref="CompileException"/> class with a specified error message.
        /// </summary>
        public CompileException(IEnumerable<Diagnostic> diagnostics) : base("Compile Error")
        {
            // The argument replaces the empty default list, so Diagnostics is null whenever the
            // caller passes null.
            Diagnostics = diagnostics;
        }

        /// <summary>
        /// Initializes a new instance of the <see cref="CompileException"/> class with a specified error message.
        /// </summary>
        public CompileException(IEnumerable<Diagnostic> diagnostics, Exception innerException) : base("Compile Error", innerException)
        {
            Diagnostics = diagnostics;
        }

        /// <summary>
        /// Initializes a new instance of the <see cref="CompileException"/> class with a specified error message.
        /// </summary>
        public CompileException(Exception innerException) : base("Compile Error", innerException) { }

        /// <inheritdoc/>
        public override string ToString()
        {
            // Output is the message, then one line per diagnostic, then the inner exception. When
            // built from an inner exception only, the diagnostic section is empty.
            StringBuilder builder = new StringBuilder();
            builder.AppendLine(Message);
            foreach (Diagnostic error in Diagnostics)
            {
                builder.AppendLine(error.ToString());
            }
            if (InnerException != null)
            {
                builder.AppendLine(InnerException.ToString());
            }
            return builder.ToString();
        }
    }
}
