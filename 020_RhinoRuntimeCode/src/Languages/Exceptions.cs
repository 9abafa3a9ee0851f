using System;

namespace Rhino.Runtime.Code.Languages
{
    /// <summary>
    /// Exception indicating requested Langauge does not have a named capability.
    /// </summary>
    public class LanguageCapabilityNotSupportedException : LanguageException
    {
        /// <inheritdoc/>
        public LanguageCapabilityNotSupportedException() : base() { }

        /// <inheritdoc/>
        public LanguageCapabilityNotSupportedException(string message) : base(message) { }

        /// <inheritdoc/>
        public LanguageCapabilityNotSupportedException(string message, Exception inner) : base(message, inner) { }
    }

    /// <summary>
    /// An issue occurred while trying to build library for a Language, e.g. I/O or compilation.
    /// </summary>
    public class LanguageLibraryBuildException : Exception
    {
        /// <inheritdoc/>
        public LanguageLibraryBuildException(string message) : base(message) { }

        /// <inheritdoc/>
        public LanguageLibraryBuildException(string message, Exception inner) : base(message, inner) { }
    }

    /// <summary>
    /// Exception indicating specified Language is not ready to provide requested services.
    /// </summary>
    public class LanguageNotReadyException : LanguageException
    {
        /// <inheritdoc/>
        public LanguageNotReadyException(ILanguage lang) : base($"Language \"{lang.Id}\" is not ready")
        {
        }
    }

    /// <summary>
    /// Exception indicating specified Runtime is not ready to provide requested services.
    /// </summary>
    public class RuntimeNotReadyException : LanguageException
    {
        /// <inheritdoc/>
        public RuntimeNotReadyException(ILanguage lang) : base($"Runtime for language \"{lang.Id}\" is not ready")
        {
        }
    }
}
