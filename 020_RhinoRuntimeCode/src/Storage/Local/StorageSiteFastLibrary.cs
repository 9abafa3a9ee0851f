using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading;
using System.Threading.Tasks;
using Rhino.Runtime.Code.Languages;
using Rhino.Runtime.Code.Serialization;

namespace Rhino.Runtime.Code.Storage.Local
{
    /// <summary>
    /// Provides a base class for creating a Library that is fast to load and enumerate and pulls its contents from the local file system, provided it can be queried with one of the supported languages: <see cref="QuerySpec"/>
    /// </summary>
    public abstract class StorageSiteFastLibrary<TShelf, TPath, TCode> : FastLibrary<TShelf, TPath, TCode>, IStorageSiteFastLibrary
        where TShelf: LibraryShelf<TPath, TCode>
        where TPath : class, ILibraryPath
        where TCode : Template
    {
        /// <summary>
        /// Whether hidden entries are enumerated.
        /// </summary>
        protected bool m_enumerateHidden;

        /// <summary>
        /// Gets or sets whether hidden entries are enumerated.
        /// </summary>
        public bool EnumerateHidden
        {
            get { return m_enumerateHidden; }
            set
            {
                // Setting the same value is a no-op, so the cached entries are not cleared
                // needlessly.
                if (value == m_enumerateHidden)
                    return;

                m_enumerateHidden = value;
                // Clears all cached entries and re-queues the root, because entries cached under
                // the old setting no longer match it.
                OnLibraryChanged();
            }
        }

        /// <summary>
        /// This is self-giving, they are just queued paths that have never been fully expanded to with all child-path dependencies.
        /// </summary>
        protected readonly HashSet<TPath> m_queuedPaths = new HashSet<TPath>();

        /// <summary>
        /// The language specification.
        /// </summary>
        protected LanguageSpec m_spec = LanguageSpec.Any;

        /// <summary>
        /// Initializes a new instance of the <see cref="StorageSiteFastLibrary"/> class.
        /// </summary>
        [DataConstructor]
        protected StorageSiteFastLibrary()
            : base()
        {
            // The root starts queued, so IsExpanded reports it unexpanded until Expand runs on it.
            m_queuedPaths.Add(m_rootPath);
        }

        /// <summary>
        /// Initializes a new instance of the <see cref="StorageSiteFastLibrary"/> class.
        /// </summary>
        protected StorageSiteFastLibrary(Uri baseUri)
            : this(baseUri, LanguageSpec.Any)
        {
            // Checked after the chained constructor has run, so the same check has already passed
            // there.
            if (!baseUri.IsFile)
                throw new ArgumentException("Uri must be a local directory uri", "baseUri");

            m_queuedPaths.Add(m_rootPath);
        }

        /// <summary>
        /// Initializes a new instance of the <see cref="StorageSiteFastLibrary"/> class.
        /// </summary>
        protected StorageSiteFastLibrary(Uri baseUri, LanguageSpec querySpec)
            : base(baseUri)
        {
            if (!baseUri.IsFile)
                throw new ArgumentException("Uri must be a local directory uri", "baseUri");

            m_spec = querySpec;
            m_queuedPaths.Add(m_rootPath);
        }

        #region Implementation of IFastLibrary
        /// <summary>
        /// Returns true if the path is expanded.
        /// </summary>
        public override bool IsExpanded(TPath path)
        {
            try
            {
                m_lock.EnterWriteLock();
                // A path counts as expanded whenever it is not queued, so a path that was never
                // queued also reports expanded.
                return !m_queuedPaths.Contains(path);
            }
            finally
            {
                if (m_lock.IsWriteLockHeld)
                    m_lock.ExitWriteLock();
            }
        }

        /// <summary>
        /// Asynchronously Expands the specific path. If the path is already expanded, nothing happens.
        /// </summary>
        /// <param name="path">the path</param>
        /// <returns>A task that can be queued for expansion on the code loop thread.</returns>
        public override async Task Expand(TPath path, CancellationToken token)
        {
            // The path is removed from the queue only after ExpandPath completes; if it throws or
            // is cancelled, the path stays queued.
            await ExpandPath(path, token);

            // Update expansion status tracking
            try
            {
                m_lock.EnterWriteLock();
                m_queuedPaths.Remove(path);
            }
            finally
            {
                if (m_lock.IsWriteLockHeld)
                    m_lock.ExitWriteLock();
            }
        }

        /// <summary>
        /// Asynchronously Expands the specific path and caches only the entries which pass the provides filter.
        /// </summary>
        /// <param name="path">the path</param>
        /// <param name="filter">the filter</param>
        /// <param name="token">the cancellation token</param>
        /// <returns>A task that can be queued for expansion on the code loop thread.</returns>
        public override async Task Expand(TPath path, ILibraryFilter filter, CancellationToken token)
        {
            // Reduces first so the filtered expansion replaces, rather than adds to, earlier
            // cached entries. The queue is left unchanged here.
            await ReducePath(path, token);
            await ExpandPath(path, filter, token);
        }

        /// <summary>
        /// Asynchronously Collapses (None-Expands) the specific path and all of its children recursively in the library. If the path is already reduced, nothing happens.
        /// </summary>
        /// <param name="path">the path</param>
        /// <returns>A task that can be queued for expansion on the code loop thread.</returns>
        public override async Task Reduce(TPath path, CancellationToken token)
        {
            // Update expansion status tracking
            try
            {
                m_lock.EnterWriteLock();
                // Queued before reducing, so the path reads as unexpanded even while ReducePath is
                // still running.
                m_queuedPaths.Add(path);
            }
            finally
            {
                if (m_lock.IsWriteLockHeld)
                    m_lock.ExitWriteLock();
            }

            await ReducePath(path, token);
        }

        #endregion

        #region Abstract Members

        /// <summary>
        /// Extracts Code Entries from specified by path identifier string.
        /// </summary>
        /// <param name="path">The id representing the path of the entry</param>
        /// <returns>The created code entry.</returns>
        protected abstract TCode CreateEntry(Uri path);

        protected abstract Task ExpandPath(TPath path, CancellationToken token);
        protected abstract Task ExpandPath(TPath path, ILibraryFilter filter, CancellationToken token);
        protected abstract Task ReducePath(TPath path, CancellationToken token);

        #endregion

        #region Overriden members
        /// <summary>
        /// Safely retrieves a known array of the entries in the library at indexer.
        /// </summary>
        /// <returns>A filtered array of the entries.</returns>
        protected override IEnumerable<TPath> SafeGetPaths()
        {
            foreach (var path in base.SafeGetPaths())
            {
                yield return path;
            }

            // Consider queued paths as valid, so you can call expand.
            foreach (var path in m_queuedPaths.Where(p => !p.IsRoot))
            {
                yield return path;
            }
        }

        /// <summary>
        /// Safely retrieves a known array of all the paths in the library at indexer and below.
        /// </summary>
        /// <returns>A filtered array of the entries.</returns>
        protected override IEnumerable<TPath> SafeTraversePaths(TPath path)
        {
            foreach (var childPath in base.SafeTraversePaths(path))
            {
                yield return childPath;
            }

            // Consider queued paths as valid, so you can call expand.
            foreach (var childPath in m_queuedPaths.Where(p => !p.IsRoot && path.IsParentOf(p)))
            {
                yield return childPath;
            }
        }

        /// <summary>
        /// Safely retrieves a known array of the codes in the library at indexer.
        /// </summary>
        /// <returns>A filtered array of the entries.</returns>
        protected override IEnumerable<TCode> SafeGetCodes()
        {
            foreach (var code in m_codes)
            {
                // Entries whose language does not match the query spec stay cached but are hidden
                // from enumeration.
                if (m_spec.Matches(code.LanguageSpec))
                    yield return code;
            }
        }

        /// <summary>
        /// Clears the entries in the library.
        /// </summary>
        protected void LockAndClearEntries()
        {
            try
            {
                m_lock.EnterWriteLock();
                m_queuedPaths.Clear();
                // The root is re-queued after clearing so the library can be expanded again from
                // the top.
                m_queuedPaths.Add(m_rootPath);
                m_codes.Clear();
            }
            finally
            {
                if (m_lock.IsWriteLockHeld)
                    m_lock.ExitWriteLock();
            }
        }

        /// <summary>
        /// This event is called either when a connection state has changed, or when the entries become dirty.
        /// </summary>
        protected override void OnLibraryChanged()
        {
            try
            {
                m_lock.EnterWriteLock();
                // LockAndClearEntries takes the write lock again while this method already holds
                // it. This only works if m_lock permits recursive entry.
                LockAndClearEntries();
            }
            finally
            {
                if (m_lock.IsWriteLockHeld)
                    m_lock.ExitWriteLock();
            }

            // Called after the lock is released, so handlers of the base notification do not run
            // under the write lock.
            base.OnLibraryChanged();
        }
        #endregion
    }
}
