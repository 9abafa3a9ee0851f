#nullable enable

using System;

using Rhino.Runtime.Code.Languages;
using Rhino.Runtime.Code.Serialization;
using Rhino.Runtime.Code.Storage;

namespace Rhino.Runtime.Code.Execution
{
    /// <summary>A Library management class</summary>
    public class StorageEntryLibrary : Library<StorageEntry>
    {
        /// <summary>Creates a new instance of the <see cref="StorageEntryLibrary"/> for serialization use.</summary>
        [DataConstructor]
        protected StorageEntryLibrary() : base() { }

        /// <inheritdoc cref="StorageEntryLibrary(Uri, LanguageSpec, bool)"/>
        public StorageEntryLibrary(Uri baseUri, bool isReadOnly = false) : this(baseUri, LanguageSpec.Any, isReadOnly) { }

        /// <summary>Creates a new instance of a <see cref="StorageEntryLibrary"/>.</summary>
        /// <param name="baseUri">The library's base uri component.</param>
        /// <param name="languageSpec">The language specification.</param>
        /// <param name="isReadOnly">Is the library read-only?</param>
        public StorageEntryLibrary(Uri baseUri, LanguageSpec languageSpec, bool isReadOnly = false) : base(baseUri, languageSpec)
        {
            // Both public constructors route here, so the read-only flag is set once at
            // construction; the two-argument form passes LanguageSpec.Any.
            IsReadOnly = isReadOnly;
        }

        /// <summary>Attempts to add a <see cref="StorageEntry"/> to this <see cref="StorageEntryLibrary"/>.</summary>
        /// <param name="source">The <see cref="StorageEntry"/> to add.</param>
        public void Add(StorageEntry source)
        {
            // Adding goes through the base class's locked add rather than touching the collection
            // directly, so concurrent callers share one lock.
            LockAndAdd(source);
        }
    }
}
