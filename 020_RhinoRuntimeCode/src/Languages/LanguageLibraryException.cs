using System;

namespace Rhino.Runtime.Code.Languages
{
    /// <summary>
    /// Represents an error trying to prepare languages for runtime.
    /// </summary>
    public class LanguageLibraryException
        : Exception
    {
        /// <summary>
        /// Initializes a new instance of the <see cref="LanguageLibraryException"/> class.
        /// </summary>
        public LanguageLibraryException()
        { }

        /// <summary>
        /// Initializes a new instance of the <see cref="LanguageLibraryException"/> class with the specified message.
        /// </summary>
        /// <param name="message">The detail message, which is saved for later retrieval by the Message property.</param>
        public LanguageLibraryException(string message)
            : base(message)
        { }

        /// <summary>
        /// Initializes a new instance of the <see cref="LanguageLibraryException"/> class with the specified message and inner exception.
        /// </summary>
        /// <param name="message">The detail message, which is saved for later retrieval by the Message property.</param>
        /// <param name="inner">The inner exception assocaited to this one.</param>
        public LanguageLibraryException(string message, Exception inner)
            : base(message, inner)
        { }
    }
}
