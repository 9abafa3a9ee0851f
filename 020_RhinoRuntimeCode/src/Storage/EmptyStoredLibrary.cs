#nullable enable

using System;

using Rhino.Runtime.Code.Execution;
using Rhino.Runtime.Code.Languages;
using Rhino.Runtime.Code.Serialization;

namespace Rhino.Runtime.Code.Storage
{
    /// <summary>A <see cref="Library{LibType}">library</see> with no expanders.</summary>
    public sealed class EmptyStoredLibrary : Library<StorageEntry>
    {
        /// <summary>Creates a new Library from its serialized parts.</summary>
        /// <param name="baseUri">The BaseUri of this library.</param>
        public EmptyStoredLibrary(Uri baseUri) : base(baseUri)
        {
        }

        /// <summary>Creates a new Library from its serialized parts.</summary>
        /// <param name="baseUri">The BaseUri of this library.</param>
        /// <param name="languageSpec">The <see cref="LanguageSpec"/> that should be used in this <see cref="EmptyStoredLibrary"/>.</param>
        public EmptyStoredLibrary(Uri baseUri, LanguageSpec languageSpec) : base(baseUri, languageSpec)
        {
        }
    }
}
