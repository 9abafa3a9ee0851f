/*
 * Extends the directory library with storage operations and a read-only flag. Each storage call is
 * forwarded to StorageSiteExtensions with this library as the site, and Move and Remove also pass
 * the timeout fixed at construction. The Try methods wrap these calls and turn any exception into
 * a false result.
 */
using System;
using System.IO;

using Rhino.Runtime.Code.Languages;
using Rhino.Runtime.Code.Serialization;

namespace Rhino.Runtime.Code.Storage.Local
{
    public abstract class FastDirectoryLibraryMutable<TShelf, TFilter, TPath, TCode> :
        FastDirectoryLibrary<TShelf, TPath, TCode>,
        IStorageSiteLibraryMutable
        where TShelf : LibraryShelf<TPath, TCode>
        where TPath : class, ILibraryPath
        where TCode : Template
    {
        /// <summary>
        /// Default timeout value handed to Move and Remove when the constructor is given none.
        /// </summary>
        protected const int TIMEOUT_SECS = 3;

        /// <summary>
        /// Stays 0 when the library is built through the parameterless data constructor, since only
        /// the public constructor assigns it.
        /// </summary>
        protected readonly int m_timeout;

        protected bool m_readOnly;
        public bool IsReadOnly
        {
            get { return m_readOnly; }
            // OnReadOnlyChanged fires only on a real change, so setting the same value twice
            // raises it once.
            protected set
            {
                if (m_readOnly != value)
                {
                    m_readOnly = value;
                    this.OnReadOnlyChanged();
                }
            }
        }

        [DataConstructor]
        protected FastDirectoryLibraryMutable()
        { }

        public FastDirectoryLibraryMutable(Uri directoryUri, LanguageSpec querySpec, int timeout = TIMEOUT_SECS)
            : base(directoryUri, querySpec)
        {
            m_timeout = timeout;
        }

        public virtual FileAttributes GetAttributes(Uri uri)
        {
            return StorageSiteExtensions.GetAttributes(this, uri);
        }

        public virtual bool Exists(Uri uri)
        {
            return StorageSiteExtensions.Exists(this, uri);
        }
        public virtual IStorage Load(Uri uri)
        {
            return StorageSiteExtensions.Load(this, uri);
        }

        public virtual bool Make(Uri uri)
        {
            return StorageSiteExtensions.Make(this, uri);
        }

        public virtual bool Move(Uri uri, Uri newUri)
        {
            return StorageSiteExtensions.Move(this, uri, newUri, m_timeout);
        }

        public virtual bool Remove(Uri uri)
        {
            return StorageSiteExtensions.Remove(this, uri, m_timeout);
        }

        public bool TryLoad(Uri uri, out IStorage storage)
        {
            storage = null;
            // Returns true whenever Load does not throw, even if it returns null; after an
            // exception storage stays null.
            try { storage = this.Load(uri); return true; }
            catch { }
            return false;
        }
        public bool TryMake(Uri uri)
        {
            try { return this.Make(uri); }
            catch { }
            return false;
        }
        public bool TryMove(Uri fromUri, Uri toUri)
        {
            try { return this.Move(fromUri, toUri); }
            catch { }
            return false;
        }
        public bool TryRemove(Uri uri)
        {
            try { return this.Remove(uri); }
            catch { }
            return false;
        }

        /// <summary>
        /// Hook for subclasses; the base does nothing.
        /// </summary>
        protected virtual void OnReadOnlyChanged()
        {
            // Do Nothing
        }
    }
}
