using System;

namespace Rhino.Runtime.Code.Languages
{
    /// <summary>
    /// Represents an error trying to prepare support for external languages.
    /// </summary>
    public class LanguageSupportException
        : LanguageException
    {
        /// <summary>
        /// Initializes a new instance of the <see cref="LanguageSupportException"/> class.
        /// </summary>
        public LanguageSupportException()
        { }

        /// <summary>
        /// Initializes a new instance of the <see cref="LanguageSupportException"/> class with the specified message.
        /// </summary>
        /// <param name="message">The detail message, which is saved for later retrieval by the Message property.</param>
        public LanguageSupportException(string message)
            : base(message)
        { }

        /// <summary>
        /// Initializes a new instance of the <see cref="LanguageSupportException"/> class with the specified message and inner exception.
        /// </summary>
        /// <param name="message">The detail message, which is saved for later retrieval by the Message property.</param>
        /// <param name="inner">The inner exception assocaited to this one.</param>
        public LanguageSupportException(string message, Exception inner)
            : base(message, inner)
        { }
    }
}
