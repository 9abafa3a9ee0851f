using System;
using System.Collections.Generic;
using Rhino.Runtime.Code.Languages;
using Rhino.Runtime.Code.Serialization;

namespace Rhino.Runtime.Code.Storage.Local
{
    /// <summary>
    /// Provides a base class for creating a mutable Library that is fast to load and enumerate and pulls its contents from the local file system, provided it can be queried with one of the supported languages: <see cref="QuerySpec"/>
    /// </summary>
    public abstract class StorageSiteMutableFastDirectoryLibrary<TShelf, TFilter, TPath, TCode> : StorageSiteFastDirectoryLibrary<TShelf, TPath, TCode>, IStorageSiteMutableLibrary
        where TShelf : LibraryShelf<TPath, TCode>
        where TPath : class, ILibraryPath
        where TCode : Template
    {
        /// <summary>
        /// Timeout passed to every Create, Move and Remove call; the data constructor never sets
        /// it, so it stays zero for instances built that way.
        /// </summary>
        readonly int _timeout;

        /// <summary>
        /// Initializes a new instance of the <see cref="StorageSiteMutableFastDirectoryLibrary"/> class.
        /// </summary>
        [DataConstructor]
        protected StorageSiteMutableFastDirectoryLibrary()
            : base()
        {
        }

        /// <summary>
        /// Initializes a new instance of the <see cref="StorageSiteMutableFastDirectoryLibrary"/> class.
        /// </summary>
        public StorageSiteMutableFastDirectoryLibrary(Uri directoryUri, LanguageSpec querySpec, int timeout = 3)
            : base(directoryUri, querySpec)
        {
            _timeout = timeout;
        }

        /// <inheritdoc />
        public virtual bool Add(ICode code)
        {
            return this.Create(code, _timeout);
        }

        /// <inheritdoc />
        public virtual bool Add(IEnumerable<ICode> codes)
        {
            // Every code is attempted even after a failure; the result is true only if all creates
            // succeeded, and true for an empty sequence.
            bool success = true;

            foreach (ICode code in codes)
                success &= this.Create(code, _timeout);

            return success;
        }

        /// <inheritdoc />
        public virtual bool Move(Uri uri, Uri newUri)
        {
            return this.Move(uri, newUri, _timeout);
        }

        /// <inheritdoc />
        public virtual bool Remove(Uri uri)
        {
          // Forwards to the overload taking a timeout, so the same timeout applies to adds, moves
          // and removes.
          return this.Remove(uri, _timeout);
        }
    }
}
