using System;
using Rhino.Runtime.Code.Languages;

namespace Rhino.Runtime.Code.Storage;

    /// <summary>
    /// Storage backend covering one or more uri schemes.
    /// </summary>
    public interface IStorageSite :
        IStorageSiteOps
    {
        /// <summary>
        /// Gets the identifier of the store.
        /// </summary>
        StorageSiteIdentity Id { get; }

        /// <summary>
        /// Gets an array of schemes supported by the storage.
        /// </summary>
        string[] Schemes { get; }

        /// <summary>
        /// On success baseUri holds the base this site shares with the given uri.
        /// </summary>
        bool IsBaseOf(Uri uri, out Uri baseUri);

        IStorageSiteLibrary Query(Uri uri, LanguageSpec querySpec);

        IStorageSiteFastLibrary QueryFast(Uri uri, LanguageSpec querySpec);

        bool CanOpen<TParent>();

        IStorageSiteContext Open<TParent>(TParent parent, StorageSiteTheme theme);

        void Reveal<TParent>(Uri uri);

}
