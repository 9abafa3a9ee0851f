using System;
using Rhino.Runtime.Code.Languages;
using Rhino.Runtime.Code.Serialization;

namespace Rhino.Runtime.Code.Storage
{
    /// <summary>
    /// A <see cref="StoredSiteLibrary{TPath, TCode, TStorageSiteLibrary}"/> implementation based on Rhino.Runtime.Code's
    /// <see cref="LibraryPath"/> type.
    /// </summary>
    /// <typeparam name="TCode"></typeparam>
    /// <typeparam name="TStorageSiteLibrary"></typeparam>
    public abstract class StoredSiteLibrary<TCode, TStorageSiteLibrary> : StoredSiteLibrary<LibraryPath, TCode, TStorageSiteLibrary>
        where TCode : class, ICode where TStorageSiteLibrary : IStorageSiteLibrary
    {
        /// <inheritdoc cref="StoredSiteLibrary{TPath, TCode, TStorageSiteLibrary}.StoredSiteLibrary()"/>
        [DataConstructor]
        protected StoredSiteLibrary() { }

        /// <inheritdoc cref="StoredSiteLibrary{TPath, TCode, TStorageSiteLibrary}.StoredSiteLibrary(Uri, LanguageSpec?)"/>
        protected StoredSiteLibrary(Uri baseUri) : base(baseUri) { }

        /// <inheritdoc cref="StoredSiteLibrary{TPath, TCode, TStorageSiteLibrary}.StoredSiteLibrary(Uri, LanguageSpec?)"/>
        protected StoredSiteLibrary(Uri baseUri, LanguageSpec? querySpec)
            : base(baseUri, querySpec) { }

        /// <inheritdoc cref="StoredSiteLibrary{TPath, TCode, TStorageSiteLibrary}.StoredSiteLibrary(IStorageSite, Uri)"/>
        protected StoredSiteLibrary(IStorageSite site, Uri baseUri) : base(site, baseUri) { }

        /// <inheritdoc cref="StoredSiteLibrary{TPath, TCode, TStorageSiteLibrary}.StoredSiteLibrary(IStorageSite, Uri, LanguageSpec?)"/>
        protected StoredSiteLibrary(IStorageSite site, Uri baseUri, LanguageSpec? querySpec)
            : base(site, baseUri, querySpec) { }
    }

    /// <summary>
    /// A <see cref="StoredSiteLibrary{TShelf, TPath, TCode, TStorageSiteLibrary}"/> implementation backed by a
    /// <see cref="LibraryShelf{TPath, TCode}"/> for code containers.
    /// </summary>
    /// <typeparam name="TPath"></typeparam>
    /// <typeparam name="TCode"></typeparam>
    /// <typeparam name="TStorageSiteLibrary"></typeparam>
    public abstract class StoredSiteLibrary<TPath, TCode, TStorageSiteLibrary>
        : StoredSiteLibrary<LibraryShelf<TPath, TCode>, TPath, TCode, TStorageSiteLibrary>
        where TPath : class, ILibraryPath where TCode : class, ICode where TStorageSiteLibrary : IStorageSiteLibrary
    {
        /// <inheritdoc cref="StoredSiteLibrary{TShelf, TPath, TCode, TStorageSiteLibrary}.StoredSiteLibrary()"/>
        [DataConstructor]
        protected StoredSiteLibrary() { }

        /// <inheritdoc cref="StoredSiteLibrary{TShelf, TPath, TCode, TStorageSiteLibrary}.StoredSiteLibrary(Uri, LanguageSpec?)"/>
        protected StoredSiteLibrary(Uri baseUri) : base(baseUri) { }

        /// <inheritdoc cref="StoredSiteLibrary{TShelf, TPath, TCode, TStorageSiteLibrary}.StoredSiteLibrary(Uri, LanguageSpec?)"/>
        protected StoredSiteLibrary(Uri baseUri, LanguageSpec? querySpec)
            : base(baseUri, querySpec) { }

        /// <inheritdoc cref="StoredSiteLibrary{TShelf, TPath, TCode, TStorageSiteLibrary}.StoredSiteLibrary(IStorageSite, Uri)"/>
        protected StoredSiteLibrary(IStorageSite site, Uri baseUri) : base(site, baseUri) { }

        /// <inheritdoc cref="StoredSiteLibrary{TShelf, TPath, TCode, TStorageSiteLibrary}.StoredSiteLibrary(IStorageSite, Uri, LanguageSpec?)"/>
        protected StoredSiteLibrary(IStorageSite site, Uri baseUri, LanguageSpec? querySpec)
            : base(site, baseUri, querySpec) { }
    }
}
