using System;
using System.Collections.Generic;

namespace Rhino.Runtime.Code.Storage
{
    /// <summary>
    /// Represents an abstract base class used by concrete type to generalize access to
    /// <see cref="StorageSiteContext{TParent}.Load(String)"/> and
    /// <see cref="StorageSiteContext{TParent}.Store(String,String)"/> methods in a user interface.
    /// </summary>
    /// <typeparam name="TParent">
    /// The type of user interface parent used in a concrete <see cref="StorageSite{TStorage}"/> implementation.
    /// </typeparam>
    /// <remarks>
    /// <see cref="StorageSiteContext{TParent}"/> instance is created by a <see cref="StorageSite{TStorage}"/> implementation
    /// with a <see cref="StorageSiteTheme"/>, which provides additional context for how the user interface should be themed
    /// and shown.
    /// 
    /// If a concrete <see cref="StorageSite{TStorage}"/> supports opening content by a user using <see cref="IStorageSiteContext"/>
    /// instance, method <see cref="StorageSite{TStorage}.CanOpen{TParent}"/> should return <c>true</c> for that user interface parent type,
    /// and method <see cref="StorageSite{TStorage}.Open{TParent}"/> should return an instance of concrete <see cref="StorageSiteContext{TParent}"/>.
    /// </remarks>
    public abstract class StorageSiteContext<TParent> : IStorageSiteContext, IDisposable
    {
        /// <summary>
        /// The instance of the user interface used by a concrete <see cref="StorageSite{TStorage}"/> implementation.
        /// </summary>
        protected TParent m_parent;

        #region Constructor
        /// <summary>
        /// Initializes a new instance of the <see cref="StorageSiteContext{TParent}"/> class.
        /// </summary>
        /// <param name="parent">
        /// The user interface parent instance.
        /// It must implement one of the parent interfaces in order to be used by a concrete <see cref="StorageSite{TStorage}"/>.
        /// </param>
        protected StorageSiteContext(TParent parent)
        {
            // parent is stored as given, with no null check; derived classes use m_parent to show
            // their UI.
            m_parent = parent;
        }
        #endregion

        #region Overrides
        
        /// <inheritdoc />
        public abstract IStorage Load(string prompt);

        /// <inheritdoc />
        public abstract IStorage Load(IStorageFilter filter, string prompt);

        /// <inheritdoc />
        public abstract IStorage Load(
            IEnumerable<IStorageFilter> filters,
            string prompt);

        /// <inheritdoc />
        public abstract IEnumerable<IStorage> LoadMany(
            string prompt);

        /// <inheritdoc />
        public abstract IEnumerable<IStorage> LoadMany(
            IStorageFilter filter, string prompt);

        /// <inheritdoc />
        public abstract IEnumerable<IStorage> LoadMany(
            IEnumerable<IStorageFilter> filters, string prompt);

        /// <inheritdoc />
        public abstract IStorage Store(string prompt, string title);

        /// <inheritdoc />
        public abstract IStorage Store(
            IStorageFilter filter, string prompt, string title);

        /// <inheritdoc />
        public abstract IStorage Store(
            IEnumerable<IStorageFilter> filters, string prompt, string title);

        /// <inheritdoc />
        public abstract Uri GetPath(string prompt);

        /// <inheritdoc />
        public void Dispose()
        {
            // Dispose(true) tells overrides the call comes from Dispose, so managed UI resources
            // can be released. SuppressFinalize keeps a finalizer added by a derived class from
            // running afterwards.
            Dispose(true);
            GC.SuppressFinalize(this);
        }

        /// <inheritdoc />
        protected virtual void Dispose(bool disposing)
        {
        }
        #endregion
    }
}
