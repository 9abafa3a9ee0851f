using System;
using System.Collections.Generic;
using Rhino.Runtime.Code.Languages;

namespace Rhino.Runtime.Code.Storage
{
    /// <summary>
    /// A <see cref="IStorageSiteMutableLibrary"/> implementation based on a
    /// <see cref="StoredFastLibrary{TShelf, TPath, TCode}"/>.
    /// </summary>
    /// <typeparam name="TShelf"></typeparam>
    /// <typeparam name="TFilter"></typeparam>
    /// <typeparam name="TPath"></typeparam>
    /// <typeparam name="TCode"></typeparam>
    public abstract class StorageSiteMutableFastLibrary<TShelf, TFilter, TPath, TCode>
        : StoredFastLibrary<TShelf, TPath, TCode>, IStorageSiteMutableLibrary
        where TShelf : LibraryShelf<TPath, TCode> where TPath : class, ILibraryPath where TCode : class, ICode
    {
        /// <inheritdoc/>
        protected StorageSiteMutableFastLibrary(Uri baseUri) : base(baseUri) { }

        /// <inheritdoc/>
        protected StorageSiteMutableFastLibrary(Uri baseUri, LanguageSpec? querySpec)
            : base(baseUri, querySpec) { }

        /// <inheritdoc/>
        protected StorageSiteMutableFastLibrary(IStorageSite site, Uri baseUri) : base(site, baseUri) { }

        /// <inheritdoc/>
        protected StorageSiteMutableFastLibrary(IStorageSite site, Uri baseUri, LanguageSpec? querySpec)
            : base(site, baseUri, querySpec) { }

        /// <inheritdoc/>
        public bool IsReadOnly => IsSiteReadOnly;

        /// <inheritdoc/>
        public bool Add(ICode code) => AddCode(code);

        /// <inheritdoc/>
        public bool Add(IEnumerable<ICode> codes) => AddCodes(codes);

        /// <inheritdoc/>
        public bool Move(Uri uri, Uri newUri) => MoveEntry(uri, newUri);

        /// <inheritdoc/>
        public bool Remove(Uri uri) => RemoveEntry(uri);
    }
}
