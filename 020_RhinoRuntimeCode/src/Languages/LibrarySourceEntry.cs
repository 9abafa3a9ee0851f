/*
 * Wraps a code item as source code through the base constructor, then sets the given language spec
 * and, optionally, a URI.
 */
using Rhino.Runtime.Code.Execution;
using Rhino.Runtime.Code.Serialization;
using System;

namespace Rhino.Runtime.Code.Languages
{
    /// <summary>
    /// An entry within a library.
    /// </summary>
    public sealed class LibrarySourceEntry : SourceCode
    {
        [DataConstructor]
        private LibrarySourceEntry() { }

        /// <summary>
        /// Unlike LibraryEntry, the spec is applied without any family check.
        /// </summary>
        public LibrarySourceEntry(ICode code, LanguageSpec spec) : base(code)
        {
            LanguageSpec = spec;
        }

        public LibrarySourceEntry(ICode code, LanguageSpec spec, Uri uri) : base(code)
        {
            LanguageSpec = spec;
            Uri = uri;
        }
    }
}
