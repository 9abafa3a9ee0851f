using System;
using Rhino.Runtime.Code.Languages;
using Rhino.Runtime.Code.Serialization;

namespace Rhino.Runtime.Code.Storage
{
    /// <summary>
    /// A <see cref="StoredFastLibrary{TPath, TCode}"/> implementation based on Rhino.Runtime.Code's <see cref="LibraryPath"/> type.
    /// </summary>
    /// <typeparam name="TCode"></typeparam>
    public abstract class StoredFastLibrary<TCode> : StoredFastLibrary<LibraryPath, TCode> where TCode : class, ICode
    {
        /// <inheritdoc cref="StoredFastLibrary{TPath, TCode}.StoredFastLibrary()"/>
        [DataConstructor]
        protected StoredFastLibrary() { }

        /// <inheritdoc cref="StoredFastLibrary{TPath, TCode}.StoredFastLibrary(Uri, LanguageSpec?)"/>
        protected StoredFastLibrary(Uri baseUri) : base(baseUri) { }

        /// <inheritdoc cref="StoredFastLibrary{TPath, TCode}.StoredFastLibrary(Uri, LanguageSpec?)"/>
        protected StoredFastLibrary(Uri baseUri, LanguageSpec? querySpec)
            : base(baseUri, querySpec) { }

        /// <inheritdoc cref="StoredFastLibrary{TPath, TCode}.StoredFastLibrary(IStorageSite, Uri)"/>
        protected StoredFastLibrary(IStorageSite site, Uri baseUri) : base(site, baseUri) { }

        /// <inheritdoc cref="StoredFastLibrary{TPath, TCode}.StoredFastLibrary(IStorageSite, Uri, LanguageSpec?)"/>
        protected StoredFastLibrary(IStorageSite site, Uri baseUri, LanguageSpec? querySpec)
            : base(site, baseUri, querySpec) { }
    }

    /// <summary>
    /// A <see cref="StoredFastLibrary{TShelf, TPath, TCode}"/> implementation backed by a
    /// <see cref="LibraryShelf{TPath, TCode}"/> for code containers.
    /// </summary>
    /// <typeparam name="TPath"></typeparam>
    /// <typeparam name="TCode"></typeparam>
    public abstract class StoredFastLibrary<TPath, TCode>
        : StoredFastLibrary<LibraryShelf<TPath, TCode>, TPath, TCode>
        where TPath : class, ILibraryPath where TCode : class, ICode
    {
        /// <inheritdoc cref="StoredFastLibrary{TShelf, TPath, TCode}.StoredFastLibrary()"/>
        [DataConstructor]
        protected StoredFastLibrary() { }

        /// <inheritdoc cref="StoredFastLibrary{TShelf, TPath, TCode}.StoredFastLibrary(Uri, LanguageSpec?)"/>
        protected StoredFastLibrary(Uri baseUri) : base(baseUri) { }

        /// <inheritdoc cref="StoredFastLibrary{TShelf, TPath, TCode}.StoredFastLibrary(Uri, LanguageSpec?)"/>
        protected StoredFastLibrary(Uri baseUri, LanguageSpec? querySpec)
            : base(baseUri, querySpec) { }

        /// <inheritdoc cref="StoredFastLibrary{TShelf, TPath, TCode}.StoredFastLibrary(IStorageSite, Uri)"/>
        protected StoredFastLibrary(IStorageSite site, Uri baseUri) : base(site, baseUri) { }

        /// <inheritdoc cref="StoredFastLibrary{TShelf, TPath, TCode}.StoredFastLibrary(IStorageSite, Uri, LanguageSpec?)"/>
        protected StoredFastLibrary(IStorageSite site, Uri baseUri, LanguageSpec? querySpec)
            : base(site, baseUri, querySpec) { }
    }
}
