using System;

namespace Rhino.Runtime.Code.Serialization
{
    /// <summary>
    /// Base exception for all serialization classes
    /// </summary>
    public class SerializationException : Exception
    {
        /// <inheritdoc/>
        public SerializationException()
            :base()
        { }

        /// <inheritdoc/>
        public SerializationException(string message)
        : base(message)
        { }

        /// <inheritdoc/>
        public SerializationException(string message, Exception inner)
        : base(message, inner)
        { }
    }
}
