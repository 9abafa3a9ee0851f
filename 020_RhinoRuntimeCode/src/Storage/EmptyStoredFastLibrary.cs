#nullable enable

using System;

using Rhino.Runtime.Code.Execution;
using Rhino.Runtime.Code.Languages;
using Rhino.Runtime.Code.Serialization;

namespace Rhino.Runtime.Code.Storage
{
    /// <summary>A <see cref="FastLibrary{LibType, FilterType}">fast library</see> with no expanders.</summary>
    public sealed class EmptyStoredFastLibrary : FastLibrary<StorageEntry, EmptyStoredFastLibraryFilter>
    {
        /// <summary>Creates a new <see cref="EmptyStoredFastLibrary"/> from its serialized parts.</summary>
        /// <param name="baseUri">The BaseUri of this library.</param>
        public EmptyStoredFastLibrary(Uri baseUri) : base(baseUri)
        {
        }

        /// <summary>Creates a new Library from its serialized parts.</summary>
        /// <param name="baseUri">The BaseUri of this library.</param>
        /// <param name="languageSpec">The <see cref="LanguageSpec"/> that should be used in this <see cref="EmptyStoredFastLibrary"/>.</param>
        public EmptyStoredFastLibrary(Uri baseUri, LanguageSpec languageSpec) : base(baseUri, languageSpec)
        {
        }

        /// <inheritdoc/>
        public override void Expand(LibraryPath path)
        {
            // no-op
        }

        /// <inheritdoc/>
        public override void Expand(LibraryPath path, EmptyStoredFastLibraryFilter filter)
        {
            // no-op
        }

        /// <inheritdoc/>
        public override void Reduce(LibraryPath path)
        {
            // no-op
        }
    }

    /// <summary>A filter for a <see cref="EmptyStoredFastLibrary"/></summary>
    public sealed class EmptyStoredFastLibraryFilter : ILibraryFilter
    {
        /// <summary>Creates a new instance of a <see cref="EmptyStoredFastLibraryFilter"/></summary>
        public EmptyStoredFastLibraryFilter()
        {
            // no-op
        }
    }
}
