using System;

namespace Rhino.Runtime.Code.Serialization
{
    /// <summary>
    /// Describes an error that occurs when a writer is used to write an element it cannot write.
    /// </summary>
    public class WriterIsPrimitiveException : SerializationException
    {
        /// <summary>
        /// Initializes a new instance of the WriterIsPrimitiveException class.
        /// </summary>
        public WriterIsPrimitiveException() : base() { }

		/// <summary>
        /// Initializes a new instance of the WriterIsPrimitiveException class with a specified error message.
        /// </summary>
        /// <param name="message">
        /// The message that describes the error.
        /// </param>
        public WriterIsPrimitiveException(string message) : base(message) { }

		/// <summary>
        /// Initializes a new instance of the WriterIsPrimitiveException class with a specified error message 
        /// and a reference to the inner exception that is the cause of this exception.
        /// </summary>
        /// <param name="message">
        /// The error message that explains the reason for the exception.
        /// </param>
        /// <param name="inner">
        /// The exception that is the cause of the current exception, or a null reference (Nothing in Visual 
        /// Basic) if no inner exception is specified.
        /// </param>
        public WriterIsPrimitiveException(string message, Exception inner)
            : base(message, inner) { }
    }
}
