/*
 * Lazily mirrors a local directory tree as a library of paths and code entries, loading one
 * directory level at a time on demand. A state map records whether each known directory is
 * unscanned, fully expanded to its top level, or partially expanded through a recursive filtered
 * scan. Expanding takes three steps: a check-and-clear run through LockAndInvoke, a disk scan on a
 * worker thread into local lists, and a commit through LockAndInvoke that updates the map, adds
 * entries and starts watching the folder. Reducing a path drops its subtree and stops watching it,
 * while a directory watcher raises library-changed events when events are enabled.
 */
using System;
using System.IO;
using System.Linq;
using System.Threading.Tasks;
using System.Collections.Generic;
using System.Threading;

using Rhino.Runtime.Code.Languages;
using Rhino.Runtime.Code.Serialization;

namespace Rhino.Runtime.Code.Storage.Local
{
    public abstract class FastDirectoryLibrary<TShelf, TPath, TCode> :
        SiteFastLibrary<TShelf, TPath, TCode>
        where TShelf : LibraryShelf<TPath, TCode>
        where TPath : class, ILibraryPath
        where TCode : Template
    {
        /// <summary>
        /// Created on the first OnEventsEnabled or by Read, and set back to null by
        /// OnEventsDisabled, which is why every use goes through ?.
        /// </summary>
        protected FastDirectoryWatcher m_watcher;

        #region core methods
        /// <summary>
        /// Builds an entry for one file's absolute uri; it is called for every non-hidden file
        /// scanned, before the language test, and for every file during Visit.
        /// </summary>
        protected abstract TCode CreateEntry(Uri path);
        #endregion

        /// <summary>
        /// Maps each known directory path to its expansion state; keys marked Empty are added to
        /// the SafeGetPaths results as folders that are known but not yet scanned. Every
        /// constructor seeds the root as Empty so the first expand of the root is accepted.
        /// </summary>
        protected readonly Dictionary<TPath, FastKind> m_fastPaths = new Dictionary<TPath, FastKind>();

        [DataConstructor]
        protected FastDirectoryLibrary()
        {
            m_fastPaths.Add(this.m_rootPath, FastKind.Empty);
        }

        protected FastDirectoryLibrary(Uri directoryUri)
            : base(directoryUri, LanguageSpec.Any)
        {
            // Only file-scheme uris are accepted, since all scanning goes through System.IO.
            if (!directoryUri.IsFile)
                throw new ArgumentException("Uri must be a local directory uri", "directoryUri");

            m_fastPaths.Add(this.m_rootPath, FastKind.Empty);
        }

        protected FastDirectoryLibrary(Uri directoryUri, LanguageSpec querySpec)
            : base(directoryUri, querySpec)
        {
            if (!directoryUri.IsFile)
                throw new ArgumentException("Uri must be a local directory uri", "directoryUri");

            m_fastPaths.Add(this.m_rootPath, FastKind.Empty);
        }

        public override bool IsHidden(TPath path)
        {
            return path.Uri.TryCheckHidden();
        }
        public override bool IsHidden(TCode code)
        {
            return code.HasUri() && code.Uri.TryCheckHidden();
        }

        /// <summary>
        /// Walks the whole tree from Base on a worker thread, ignoring the state map,
        /// EnumerateHidden and the language spec; if Base is not an existing directory, the visitor
        /// gets neither Begin nor End.
        /// </summary>
        public override Task Visit(ILibraryVisitor visitor, CancellationToken token)
        {
            if (this.TryGetDirectoryInfo(this.Base, out DirectoryInfo dirInfo))
                return Task.Run(() =>
                {
                    visitor.Begin();

                    this.TryVisitPath(visitor, dirInfo, token);

                    // End still runs when cancellation cuts the walk short.
                    visitor.End();
                });
            else
                return Task.CompletedTask;
        }

        protected override IEnumerable<TPath> SafeGetPaths()
        {
            foreach (var path in base.SafeGetPaths())
                yield return path;

            // Adds known but unscanned folders; the root is left out.
            foreach (var path in this.GetEmptyPaths().Where(p => !p.IsRoot))
                yield return path;
        }
        protected override IEnumerable<TPath> SafeGetPaths(TPath path)
        {
            foreach (var _path in base.SafeGetPaths(path))
                yield return _path;

            // Empty paths are matched here with IsBaseOf, while SafeTraversePaths below matches
            // them with IsParentOf.
            foreach (var _path in this.GetEmptyPaths().Where(p => !p.IsRoot && path.IsBaseOf(p)))
                yield return _path;
        }
        protected override IEnumerable<TPath> SafeTraversePaths(TPath path)
        {
            foreach (var _path in base.SafeTraversePaths(path))
                yield return _path;

            foreach (var _path in this.GetEmptyPaths().Where(p => !p.IsRoot && path.IsParentOf(p)))
                yield return _path;
        }

        protected override async Task LockAndExpandPath(TPath path, CancellationToken token)
        {
            // Returns early when the path is unknown or already Full, so expanding a loaded folder
            // again does no disk work.
            if (!this.LockAndInvoke(() => this.SafeBeginExpand(path)))
                return;

            // Results go into local lists because the scan runs outside the lock; they reach the
            // library only in SafeEndExpand.
            var paths = new List<TPath>();
            var codes = new List<TCode>();

            if (path.IsRoot)
                await ExpandBasePath(token, paths, codes);
            else
                await ExpandPath(path, token, paths, codes);

            this.LockAndInvoke(() => this.SafeEndExpand(path, paths, codes));
        }
        protected override async Task LockAndExpandPath(TPath path, ILibraryFilter filter, CancellationToken token)
        {
            // Unlike the plain expand, a filtered expand also proceeds on a Full path and replaces
            // its contents.
            if (!this.LockAndInvoke(() => this.SafeBeginFilteredExpand(path)))
                return;

            var codes = new List<TCode>();

            if (path.IsRoot)
                await ExpandBasePath(token, codes, filter);
            else
                await ExpandPath(path, token, codes, filter);

            this.LockAndInvoke(() => this.SafeEndFilteredExpand(path, codes));
        }

        /// <summary>
        /// Does nothing if the path is already Empty. An unknown path is not skipped: its subtree
        /// is cleared and it is added to the map as Empty.
        /// </summary>
        protected override Task LockAndReducePath(TPath path)
        {
            m_lock.EnterWriteLock();
            try
            {
                var kind = FastKind.Empty;
                if (m_fastPaths.TryGetValue(path, out kind) && (kind == FastKind.Empty))
                    return Task.CompletedTask;

                this.SafeClearFastPaths(path);
                this.SafeClearEntries(path);

                m_fastPaths[path] = FastKind.Empty;

                m_watcher?.Unwatch(path.Uri);

                return Task.CompletedTask;
            }
            finally
            {
                // Exiting only while this thread holds the write lock keeps a failed
                // EnterWriteLock from raising a second exception here.
                if (m_lock.IsWriteLockHeld)
                    m_lock.ExitWriteLock();
            }
        }

        /// <summary>
        /// Returns true for Empty or Partial, and false for Full or an unknown path. A Partial path
        /// first drops its filtered entries and the state of the paths under it, so the full scan
        /// does not add duplicates.
        /// </summary>
        protected bool SafeBeginExpand(TPath path)
        {
            if (m_fastPaths.TryGetValue(path, out FastKind kind))
                if (kind != FastKind.Full)
                {
                    if (kind == FastKind.Partial)
                    {
                        this.SafeClearFastPaths(path);
                        this.SafeClearEntries(path);
                    }
                    return true;
                }
            return false;
        }
        /// <summary>
        /// Accepts any known path in any state and clears it, so results from an earlier plain or
        /// filtered expand are replaced.
        /// </summary>
        protected bool SafeBeginFilteredExpand(TPath path)
        {
            if (m_fastPaths.ContainsKey(path))
            {
                this.SafeClearFastPaths(path);
                this.SafeClearEntries(path);
                return true;
            }
            return false;
        }

        protected void SafeEndExpand(TPath path, List<TPath> paths, List<TCode> codes)
        {
            // Each subfolder found becomes Empty, ready for its own expand.
            foreach (var _path in paths)
                m_fastPaths[_path] = FastKind.Empty;
            m_codes.AddRange(codes);

            // Once the path is marked Full, later plain expands of it return early until it is
            // reduced.
            m_fastPaths[path] = FastKind.Full;

            m_watcher?.Watch(path.Uri);
        }
        protected void SafeEndFilteredExpand(TPath path, List<TCode> codes)
        {
            m_codes.AddRange(codes);

            // Partial makes the next plain expand clear these filtered entries before it rescans.
            m_fastPaths[path] = FastKind.Partial;

            m_watcher?.Watch(path.Uri);
        }

        /// <summary>
        /// At the root the whole map is emptied, root key included, so callers must write the root
        /// state back afterwards, as SafeEndExpand and LockAndReducePath do. Otherwise every key
        /// for which path.IsBaseOf returns true is removed; the keys are copied to an array first
        /// because a dictionary cannot change while it is enumerated.
        /// </summary>
        protected void SafeClearFastPaths(TPath path)
        {
            if (path.IsRoot)
                m_fastPaths.Clear();
            else
                foreach (var _path in m_fastPaths.Keys.ToArray())
                    if (path.IsBaseOf(_path))
                        m_fastPaths.Remove(_path);
        }

        /// <summary>
        /// A root clear empties m_codes without raising OnCodeRemoved; a non-root clear removes the
        /// codes GetCodes(path) returns and raises OnCodeRemoved only for those actually removed.
        /// </summary>
        protected void SafeClearEntries(TPath path)
        {
            if (path.IsRoot)
            {
                m_codes.Clear();
            }
            else
            {
                foreach (var code in this.GetCodes(path))
                    if (m_codes.Remove(code))
                        this.OnCodeRemoved(code);
            }
        }

        protected Task ExpandBasePath(CancellationToken token, List<TPath> paths, List<TCode> codes)
        {
            return Task.Run(() => ExpandPath(this.Base, token, paths, codes));
        }
        protected Task ExpandBasePath(CancellationToken token, List<TCode> codes, ILibraryFilter filter)
        {
            return Task.Run(() => ExpandPath(this.Base, token, codes, filter));
        }
        protected Task ExpandPath(TPath path, CancellationToken token, List<TPath> paths, List<TCode> codes)
        {
            // Library paths are relative to Base, so they are made absolute before the disk is
            // read.
            return Task.Run(() => ExpandPath(path.Uri.ToAbsoluteUri(this.Base), token, paths, codes));
        }
        protected Task ExpandPath(TPath path, CancellationToken token, List<TCode> codes, ILibraryFilter filter)
        {
            return Task.Run(() => ExpandPath(path.Uri.ToAbsoluteUri(this.Base), token, codes, filter));
        }

        /// <summary>
        /// Scans one level only, immediate subfolders and files; a folder that no longer exists
        /// leaves both lists unchanged.
        /// </summary>
        protected void ExpandPath(Uri uri, CancellationToken token, List<TPath> paths, List<TCode> codes)
        {
            if (!this.TryGetDirectoryInfo(uri, out DirectoryInfo dirInfo))
                return;

            paths.AddRange(this.GetPaths(dirInfo, SearchOption.TopDirectoryOnly, token));
            codes.AddRange(this.GetCodes(dirInfo, SearchOption.TopDirectoryOnly, token));
        }
        protected void ExpandPath(Uri uri, CancellationToken token, List<TCode> codes, ILibraryFilter filter)
        {
            if (!this.TryGetDirectoryInfo(uri, out DirectoryInfo dirInfo))
                return;

            // Descends into every subfolder and keeps only files the filter matches, but records
            // no subfolder paths.
            codes.AddRange(this.GetCodes(dirInfo, SearchOption.AllDirectories, token).Where(filter.Matches));
        }

        protected IEnumerable<TPath> GetEmptyPaths()
        {
            foreach (var kvp in m_fastPaths)
                if (kvp.Value == FastKind.Empty)
                    yield return kvp.Key;
        }
        protected IEnumerable<TPath> GetPaths(DirectoryInfo dirInfo, SearchOption searchOption, CancellationToken token)
        {
            // GetDirectories builds the full array before the loop, so cancellation stops the
            // yielding but not the listing itself.
            foreach (var _path in dirInfo.GetDirectories("*.*", searchOption))
            {
                if (token.IsCancellationRequested)
                    break;

                if (this.EnumerateHidden || !_path.Attributes.HasFlag(FileAttributes.Hidden))
                {
                    var absolute = new Uri(_path.FullName.ToNormDirectoryPath());
                    // The created path is relative to Base, the same form used for the keys of
                    // m_fastPaths.
                    var relative = this.Base.GetRelativeUri(absolute);

                    yield return this.CreatePath(relative);
                }
            }
        }
        protected IEnumerable<TCode> GetCodes(DirectoryInfo dirInfo, SearchOption searchOption, CancellationToken token)
        {
            // Any is checked once, so the unfiltered case needs no Matches call per file.
            var anyFile = (m_spec == LanguageSpec.Any);
            foreach (var file in dirInfo.GetFiles("*.*", searchOption))
            {
                if (token.IsCancellationRequested)
                    break;

                if (this.EnumerateHidden || !file.Attributes.HasFlag(FileAttributes.Hidden))
                {
                    // The entry is created before the language test because its LanguageSpec comes
                    // from the entry itself.
                    var code = this.CreateEntry(new Uri(file.FullName));

                    if (anyFile || m_spec.Matches(code.LanguageSpec))
                        yield return code;
                }
            }
        }

        /// <summary>
        /// Visits a folder's files before recursing into its subfolders. If listing the files
        /// throws UnauthorizedAccessException the subfolders are skipped as well; the same failure
        /// while listing subfolders ends this folder's walk silently.
        /// </summary>
        protected void TryVisitPath(ILibraryVisitor visitor, DirectoryInfo path, CancellationToken token)
        {
            try
            {
                if (token.IsCancellationRequested)
                    return;

                foreach (var file in path.GetFiles())
                {
                    if (token.IsCancellationRequested)
                        return;

                    var entry = this.CreateEntry(new Uri(file.FullName));

                    visitor.Visit(entry);
                }
            }
            catch (UnauthorizedAccessException) { return; }

            try
            {
                if (token.IsCancellationRequested)
                    return;

                foreach (var dir in path.GetDirectories())
                {
                    if (token.IsCancellationRequested)
                        return;

                    TryVisitPath(visitor, dir, token);
                }
            }
            catch (UnauthorizedAccessException) { }
        }

        /// <summary>
        /// Gives false and a null dirInfo when the normalized path is not an existing directory, so
        /// a missing folder throws nothing.
        /// </summary>
        protected bool TryGetDirectoryInfo(Uri uri, out DirectoryInfo dirInfo)
        {
            dirInfo = null;

            var path = uri.ToNormPath();
            if (Directory.Exists(path))
            {
                dirInfo = new DirectoryInfo(path);

                return true;
            }

            return false;
        }

        protected override void OnEventsEnabled()
        {
            base.OnEventsEnabled();

            if (m_watcher == null)
                m_watcher = new FastDirectoryWatcher(this.Base);

            // Removing the handler before adding it keeps one subscription when events are enabled
            // more than once.
            m_watcher.Changed -= OnContainerChanged;
            m_watcher.Changed += OnContainerChanged;
            // Only the Contents filter makes the watcher report changes; every other library
            // filter maps to None.
            m_watcher.EventsFilter = (LibraryEventFilter.Contents == this.EventsFilter) ? StorageEventFilter.All : StorageEventFilter.None;
            m_watcher.Enabled = true;
        }
        protected override void OnEventsDisabled()
        {
            base.OnEventsDisabled();

            if (m_watcher == null)
                return;

            m_watcher.Changed -= OnContainerChanged;
            m_watcher.Enabled = false;
            // Dropping the watcher means the next enable builds a fresh one on the current Base.
            m_watcher = null;
        }

        protected void OnContainerChanged()
        {
            this.OnLibraryChanged();
        }

        protected override void OnEventsFilterChanged()
        {
            base.OnEventsFilterChanged();

            if (m_watcher == null)
                return;

            m_watcher.EventsFilter = (LibraryEventFilter.Contents == this.EventsFilter) ? StorageEventFilter.All : StorageEventFilter.None;
        }

        public override void Read(IReader reader)
        {
            base.Read(reader);

            // A deserialized library gets a new watcher on its restored Base, but the watcher is
            // not subscribed or enabled until OnEventsEnabled runs.
            m_watcher = new FastDirectoryWatcher(this.Base);
        }

        /// <summary>
        /// Empty means known but not scanned, Full means its immediate folders and files are
        /// loaded, and Partial means it was loaded by a recursive filtered scan.
        /// </summary>
        protected enum FastKind { Empty, Full, Partial }
    }
}
