using System;
using System.IO;
using Rhino.Runtime.Code.Languages;

namespace Rhino.Runtime.Code.Storage
{
    /// <summary>
    /// Represents an abstract base class to be inherited by concrete <see cref="IStorageSite"/> implementations.
    /// </summary>
    /// <typeparam name="TStorage">
    /// The concrete type of the storage class used by the concrete storage site.
    /// This type must implement the <see cref="IStorage"/> interface.
    /// This type is used to return strongly-typed methods from the <see cref="TryLoad(System.Uri,out TStorage)"/>
    /// method.
    /// </typeparam>
    /// <seealso cref="IStorageSite"/>
    public abstract class StorageSite<TStorage> : IStorageSite, IStorageSiteOps where TStorage : IStorage
    {
        /// <summary>
        /// The caller's array is kept by reference, so later changes to it show through Schemes.
        /// </summary>
        string[] m_schemes;
        /// <summary>
        /// Initializes a new instance of the <see cref="StorageSite{TStorage}"/> class.
        /// </summary>
        /// <param name="schemes">
        /// The URI schemes supported by the storage site. At least one scheme is required.
        /// </param>
        public StorageSite(params string[] schemes)
        {
            // Only the array itself is checked; its entries are stored as given.
            if (schemes == null)
                throw new ArgumentNullException(nameof(schemes));
            if (schemes.Length == 0)
                throw new ArgumentException(@"At least one scheme is required");
            Schemes = schemes;
        }

        #region Overrides

        /// <inheritdoc />
        public string[] Schemes
        {
            get => m_schemes;
            private set => m_schemes = value;
        }

        /// <inheritdoc />
        public abstract bool IsReadOnly { get; }

        /// <inheritdoc />
        public abstract StorageSiteIdentity Id { get; }
        
        /// <inheritdoc />
        public abstract bool IsBaseOf(Uri uri, out Uri baseUri);

        /// <summary>
        /// Non-generic callers reach Load through here, and its exceptions propagate, unlike
        /// TryLoad.
        /// </summary>
        IStorage IStorageSiteOps.Load(Uri uri) => Load(uri);

        bool IStorageSiteOps.TryLoad(Uri uri, out IStorage storage)
        {
            storage = null;
            // An out IStorage cannot bind to an out TStorage directly, so the concrete result is
            // loaded into a local and assigned after.
            if (TryLoad(uri, out TStorage concrete))
            {
                storage = concrete;
                return true;
            }
            return false;
        }

        /// <inheritdoc />
        public bool TryLoad(Uri uri, out TStorage storage)
        {
            storage = default(TStorage);
            try
            {
                // Any exception from Load yields false with default storage, while a Load that
                // returns null still counts as success.
                storage = Load(uri);
                return true;
            }
            catch
            {
            }
            return false;
        }

        /// <inheritdoc />
        public bool TryMake(Uri uri)
        {
            // TryMake, TryMove and TryRemove turn exceptions into false, so false may mean either
            // a failure reported by the operation or an exception.
            try
            {
                return Make(uri);
            }
            catch
            {
            }
            return false;
        }

        /// <inheritdoc />
        public bool TryMove(Uri fromUri, Uri toUri)
        {
            try
            {
                return Move(fromUri, toUri);
            }
            catch
            {
            }
            return false;
        }

        /// <inheritdoc />
        public bool TryRemove(Uri uri)
        {
            try
            {
                return Remove(uri);
            }
            catch
            {
            }
            return false;
        }

        /// <inheritdoc />
        public abstract IStorageSiteLibrary Query(Uri uri, LanguageSpec querySpec);

        /// <inheritdoc />
        public abstract IStorageSiteFastLibrary QueryFast(Uri uri, LanguageSpec querySpec);

        /// <inheritdoc />
        public abstract bool CanOpen<TParent>();

        /// <inheritdoc />
        public abstract IStorageSiteContext Open<TControl>(TControl parent, StorageSiteTheme theme);

        /// <inheritdoc />
        public abstract void Reveal<TParent>(Uri uri);

        /// <inheritdoc />
        public abstract bool Exists(Uri uri);

        /// <inheritdoc />
        public abstract FileAttributes GetAttributes(Uri uri);

        /// <inheritdoc />
        public abstract TStorage Load(Uri uri);

        /// <inheritdoc />
        public abstract bool Make(Uri uri);

        /// <inheritdoc />
        public abstract bool Move(Uri fromUri, Uri toUri);

        /// <inheritdoc />
        public abstract bool Remove(Uri uri);
        #endregion
    }
}
