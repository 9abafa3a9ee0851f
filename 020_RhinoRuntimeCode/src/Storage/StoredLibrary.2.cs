using System;
using Rhino.Runtime.Code.Languages;
using Rhino.Runtime.Code.Serialization;

namespace Rhino.Runtime.Code.Storage
{
    /// <summary>
    /// A <see cref="StoredLibrary{TPath, TCode}"/> implementation based on Rhino.Runtime.Code's <see cref="LibraryPath"/> type.
    /// </summary>
    /// <typeparam name="TCode"></typeparam>
    public abstract class StoredLibrary<TCode> : StoredLibrary<LibraryPath, TCode> where TCode : class, ICode
    {
        /// <inheritdoc cref="StoredLibrary{TPath, TCode}.StoredLibrary()"/>
        [DataConstructor]
        protected StoredLibrary() { }

        /// <inheritdoc cref="StoredLibrary{TPath, TCode}.StoredLibrary(Uri, LanguageSpec?)"/>
        protected StoredLibrary(Uri baseUri) : base(baseUri) { }

        /// <inheritdoc cref="StoredLibrary{TPath, TCode}.StoredLibrary(Uri, LanguageSpec?)"/>
        protected StoredLibrary(Uri baseUri, LanguageSpec? querySpec) : base(baseUri, querySpec) { }

        /// <inheritdoc cref="StoredLibrary{TPath, TCode}.StoredLibrary(IStorageSite, Uri)"/>
        protected StoredLibrary(IStorageSite site, Uri baseUri) : base(site, baseUri) { }

        /// <inheritdoc cref="StoredLibrary{TPath, TCode}.StoredLibrary(IStorageSite, Uri, LanguageSpec?)"/>
        protected StoredLibrary(IStorageSite site, Uri baseUri, LanguageSpec? querySpec)
            : base(site, baseUri, querySpec) { }
    }

    /// <summary>
    /// A <see cref="StoredLibrary{TShelf, TPath, TCode}"/> implementation backed by a
    /// <see cref="LibraryShelf{TPath,TCode}"/> for code containers.
    /// </summary>
    /// <typeparam name="TPath"></typeparam>
    /// <typeparam name="TCode"></typeparam>
    public abstract class StoredLibrary<TPath, TCode> : StoredLibrary<LibraryShelf<TPath, TCode>, TPath, TCode>
        where TPath : class, ILibraryPath where TCode : class, ICode
    {
        /// <inheritdoc cref="StoredLibrary{TShelf, TPath, TCode}.StoredLibrary()"/>
        [DataConstructor]
        protected StoredLibrary() { }

        /// <inheritdoc cref="StoredLibrary{TShelf, TPath, TCode}.StoredLibrary(Uri, LanguageSpec?)"/>
        protected StoredLibrary(Uri baseUri) : base(baseUri) { }

        /// <inheritdoc cref="StoredLibrary{TShelf, TPath, TCode}.StoredLibrary(Uri, LanguageSpec?)"/>
        protected StoredLibrary(Uri baseUri, LanguageSpec? querySpec) : base(baseUri, querySpec) { }

        /// <inheritdoc cref="StoredLibrary{TShelf, TPath, TCode}.StoredLibrary(IStorageSite, Uri)"/>
        protected StoredLibrary(IStorageSite site, Uri baseUri) : base(site, baseUri) { }

        /// <inheritdoc cref="StoredLibrary{TShelf, TPath, TCode}.StoredLibrary(IStorageSite, Uri, LanguageSpec?)"/>
        protected StoredLibrary(IStorageSite site, Uri baseUri, LanguageSpec? querySpec)
            : base(site, baseUri, querySpec) { }
    }
}
