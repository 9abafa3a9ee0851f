using System;

namespace Rhino.Runtime.Code
{
    /// <summary>
    /// Represents an error with evaluating code
    /// </summary>
    public class ExecuteException : CodeException
    {
        /// <summary>
        /// Initializes a new instance of the <see cref="ExecuteException"/> type.
        /// </summary>
        public ExecuteException() { }

        /// <summary>
        /// Initializes a new instance of the <see cref="ExecuteException"/> type.
        /// </summary>
        public ExecuteException(string message) : base(message) { }

        /// <summary>
        /// Initializes a new instance of the <see cref="ExecuteException"/> type.
        /// </summary>
        public ExecuteException(string message, Exception inner) : base(message, inner) { }
    }
}
