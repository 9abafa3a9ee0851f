using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Security.Cryptography;
using System.Text;
using Rhino.Runtime.Code.Languages;
using Rhino.Runtime.Code.Serialization;

namespace Rhino.Runtime.Code.Storage.Local
{
    /// <summary>
    /// This is the concrete library with the default path, entry and shelf types. It lists every
    /// language unless a query spec is given.
    /// </summary>
    public class DirectoryLibrary : DirectoryLibrary<LibraryShelf<LibraryPath, StorageEntry>, LibraryPath, StorageEntry>
    {
        public DirectoryLibrary(Uri directoryUri)
            : base(directoryUri, LanguageSpec.Any) { }

        public DirectoryLibrary(Uri directoryUri, LanguageSpec querySpec)
            : base(directoryUri, querySpec) { }

        protected override LibraryPath CreatePath(Uri uri)
        {
            return new LibraryPath(uri);
        }

        protected override StorageEntry CreateEntry(Uri path)
        {
            return new StorageEntry(path);
        }

        protected override LibraryShelf<LibraryPath, StorageEntry> CreateShelf(LibraryPath path, IEnumerable<LibraryPath> paths, IEnumerable<StorageEntry> codes)
        {
            return new LibraryShelf<LibraryPath, StorageEntry>(path, paths, codes);
        }
    }

    /// <summary>
    /// This is the concrete editable library with the same default types and the default timeout.
    /// </summary>
    public class DirectoryLibraryMutable : DirectoryLibraryMutable<LibraryShelf<LibraryPath, StorageEntry>, LibraryPath, StorageEntry>
    {
        [DataConstructor]
        protected DirectoryLibraryMutable() { }

        public DirectoryLibraryMutable(Uri directoryUri)
            : base(directoryUri, LanguageSpec.Any) { }

        public DirectoryLibraryMutable(Uri directoryUri, LanguageSpec querySpec)
            : base(directoryUri, querySpec) { }

        protected override LibraryPath CreatePath(Uri uri)
        {
            return new LibraryPath(uri);
        }

        protected override StorageEntry CreateEntry(Uri path)
        {
            return new StorageEntry(path);
        }

        protected override LibraryShelf<LibraryPath, StorageEntry> CreateShelf(LibraryPath path, IEnumerable<LibraryPath> paths, IEnumerable<StorageEntry> codes)
        {
            return new LibraryShelf<LibraryPath, StorageEntry>(path, paths, codes);
        }
    }

    /// <summary>
    /// Edit operations go through StorageSiteExtensions. The Try methods turn any exception into
    /// false.
    /// </summary>
    public abstract class DirectoryLibraryMutable<TShelf, TPath, TCode> : DirectoryLibrary<TShelf, TPath, TCode>, IStorageSiteLibraryMutable
        where TShelf : LibraryShelf<TPath, TCode>
        where TPath : class, ILibraryPath
        where TCode : Template
    {
        /// <summary>
        /// This is a timeout in seconds, handed only to Move and Remove.
        /// </summary>
        protected const int TIMEOUT_SECS = 3;
        protected readonly int m_timeout;

        protected bool m_readOnly;

        /// <summary>
        /// OnReadOnlyChanged fires only when the value actually changes. Setting the same value
        /// again raises nothing.
        /// </summary>
        public bool IsReadOnly { get => m_readOnly; protected set { if (m_readOnly != value) { m_readOnly = value; OnReadOnlyChanged(); } } }

        [DataConstructor]
        protected DirectoryLibraryMutable() { }

        /// <summary>
        /// The timeout is stored once at construction and never changes afterwards.
        /// </summary>
        public DirectoryLibraryMutable(Uri directoryUri, LanguageSpec querySpec, int timeout = TIMEOUT_SECS)
            : base(directoryUri, querySpec)
        {
            m_timeout = timeout;
        }

        /// <summary>
        /// Queries the attribute flags of the file or directory at the given <paramref name="uri"/>.
        /// </summary>
        /// <param name="uri">The uri to query (file or directory).</param>
        /// <returns>The file attributes flags.</returns>
        public virtual FileAttributes GetAttributes(Uri uri)
        {
            return StorageSiteExtensions.GetAttributes(this, uri);
        }

        /// <summary>
        /// Queries whether a file or directory exists at the specified uri.
        /// </summary>
        /// <param name="uri">The uri to query (file or directory).</param>
        /// <returns><see langword="true"/> when the file or directory exists, otherwise <see langword="false"/>.</returns>
        public virtual bool Exists(Uri uri)
        {
            return StorageSiteExtensions.Exists(this, uri);
        }

        /// <summary>
        /// Loads an <see cref="IStorage"/> instance representing the file containing or directory at the specified uri.
        /// </summary>
        /// <param name="uri">The uri to load into a storage instance.</param>
        /// <returns>The storage instance representing a file containing or directory.</returns>
        public virtual IStorage Load(Uri uri)
        {
            return StorageSiteExtensions.Load(this, uri);
        }

        /// <summary>
        /// Creates a directory containing a file at the specifed uri.
        /// </summary>
        /// <param name="uri">The path of the containing directory.</param>
        /// <returns><see langword="true"/> when the cointaining directory was created, otherwise <see langword="false"/>.</returns>
        /// <remarks>
        /// If the uri has no extension then the uri is considered the directory.
        /// If the uri has an extension, the parent directory is constructed.
        /// </remarks>
        public virtual bool Make(Uri uri)
        {
            return StorageSiteExtensions.Make(this, uri);
        }

        /// <summary>
        /// Moves the file at the current uri to a new uri.
        /// </summary>
        /// <param name="uri">The from uri.</param>
        /// <param name="newUri">The to uri.</param>
        /// <returns><see langword="true"/> when the file or directory was moved, otherwise <see langword="false"/>.</returns>
        public virtual bool Move(Uri uri, Uri newUri)
        {
            return StorageSiteExtensions.Move(this, uri, newUri, m_timeout);
        }

        /// <summary>
        /// Deletes the file at the specified uri.
        /// </summary>
        /// <param name="uri">The uri of teh file to delete.</param>
        /// <returns>
        /// <para><see langword="true"/> when no file exists after delete operation has finished.</para>
        /// <para><see langword="false"/> when the file could not be deleted.</para>
        /// </returns>
        public virtual bool Remove(Uri uri)
        {
            return StorageSiteExtensions.Remove(this, uri, m_timeout);
        }

        /// <summary>
        /// Loads an <see cref="IStorage"/> instance representing the file containing or directory at the specified <paramref name="uri"/>.
        /// </summary>
        /// <param name="uri"> The uri to load into a storage instance.</param>
        /// <param name="storage">The storage instance representing a file containing or directory.</param>
        /// <returns><see langword="true"/> when the storage instance was successfully loaded, otherwises <see langword="false"/>.</returns>
        public bool TryLoad(Uri uri, out IStorage storage)
        {
            // storage is null on every failure path.
            storage = null;

            // Any exception from Load, including one from an override, is swallowed and reported
            // as false.
            try { storage = this.Load(uri); return true; } catch { }

            return false;
        }

        /// <summary>
        /// Tries to create a file at the file uri.
        /// </summary>
        /// <param name="uri">The uri of the file to create.</param>
        /// <returns><see langword="true"/> when the containing directory and file was created, otherwises <see langword="false"/>.</returns>
        public bool TryMake(Uri uri)
        {
            // Exceptions and a false result from Make both come back as false, so callers cannot
            // tell them apart.
            try { return this.Make(uri); } catch { }

            return false;
        }

        /// <summary>
        /// Tries to move a file from one uri to a new uri.
        /// </summary>
        /// <param name="fromUri">The from uri.</param>
        /// <param name="toUri">The to uri.</param>
        /// <returns><see langword="true"/> when the file move operation completed, otherwises <see langword="false"/>.</returns>
        public bool TryMove(Uri fromUri, Uri toUri)
        {
            // A failed or timed-out move and a thrown exception both give false here.
            try { return this.Move(fromUri, toUri); } catch { }

            return false;
        }

        /// <summary>
        /// Tries to delete the file at the specified uri.
        /// </summary>
        /// <param name="uri">The uri of the file to delete.</param>
        /// <returns>
        /// <para><see langword="true"/> when no file exists after delete operation has finished.</para>
        /// <para><see langword="false"/> when the file could not be deleted.</para>
        /// </returns>
        public bool TryRemove(Uri uri)
        {
            // An exception from Remove yields false.
            try { return this.Remove(uri); } catch { }

            return false;
        }

        protected virtual void OnReadOnlyChanged() { }
    }

    /// <summary>
    /// A simple directory-based library. 
    /// </summary>
    public abstract class DirectoryLibrary<TShelf, TPath, TCode> : SiteLibrary<TShelf, TPath, TCode>
        where TShelf : LibraryShelf<TPath, TCode>
        where TPath : class, ILibraryPath
        where TCode : Template
    {
        #region Members and Properties

        protected DirectoryWatcher m_watcher;

        #endregion

        #region Constructors

        [DataConstructor]
        protected DirectoryLibrary() { }

        protected DirectoryLibrary(Uri directoryUri)
            : base(directoryUri, LanguageSpec.Any)
        {
            // Only file-scheme uris are accepted. Any other scheme throws before the instance is
            // usable.
            if (!directoryUri.IsFile)
                throw new ArgumentException("Uri must be a local directory uri", "directoryUri");
        }

        /// <summary>
        /// This overload scans the folder immediately, so the listing is filled before events are
        /// enabled.
        /// </summary>
        protected DirectoryLibrary(Uri directoryUri, LanguageSpec querySpec)
            : base(directoryUri, querySpec)
        {
            if (!directoryUri.IsFile)
                throw new ArgumentException("Uri must be a local directory uri", "directoryUri");

            this.UpdateBasePath();
        }

        #endregion

        public override bool IsHidden(TPath path)
        {
            return path.Uri.TryCheckHidden();
        }

        public override bool IsHidden(TCode code)
        {
            // Code with no uri is never treated as hidden.
            return code.HasUri() && code.Uri.TryCheckHidden();
        }

        protected override void OnLibraryChanged()
        {
            // The rescan mutates m_codes, so it holds the write lock. The lock is released before
            // base.OnLibraryChanged runs, so listeners are notified without it held.
            m_lock.EnterWriteLock();
            try
            {
                this.UpdateBasePath();
            }
            finally
            {
                // The IsWriteLockHeld check means the lock is exited only if it was actually
                // taken.
                if (m_lock.IsWriteLockHeld)
                    m_lock.ExitWriteLock();
            }

            base.OnLibraryChanged();
        }

        protected void UpdateBasePath()
        {
            var path = this.Base.ToNormPath();

            if (!Directory.Exists(path))
                return;

            var info = new DirectoryInfo(path);

            // With LanguageSpec.Any every entry passes, so the per-file Matches call is skipped.
            var matchany = m_spec == LanguageSpec.Any;
            var search = SearchOption.AllDirectories;

            // The search recurses into every subfolder with "*.*". When it fails on IO or access,
            // the earlier contents are kept and the scan ends without throwing.
            FileInfo[] files;
            try { files = info.GetFiles("*.*", search); }
            catch (Exception ex) when (ex is IOException || ex is UnauthorizedAccessException) { return; }

            // The list is cleared only after the directory is confirmed to exist. When the folder
            // is missing, the earlier contents are kept rather than emptied.
            m_codes.Clear();

            foreach (var file in files)
            {
                var entry = this.CreateEntry(new Uri(file.FullName));

                // A hidden file is skipped only when its entry reports LanguageSpec.Any, meaning
                // no script language was recognised for it. Hidden files with a recognised
                // language are still listed, subject to the language filter below.
                if (!EnumerateHidden &&
                     file.Attributes.HasFlag(FileAttributes.Hidden) &&
                     entry.LanguageSpec == LanguageSpec.Any)
                    continue;

                if (!matchany && !m_spec.Matches(entry.LanguageSpec))
                    continue;

                m_codes.Add(entry);
            }
        }

        protected override void OnEventsEnabled()
        {
            base.OnEventsEnabled();

            // This guard stops a second enable from creating another watcher, which would
            // subscribe OnContainerChanged twice.
            if (m_watcher != null)
                return;

            m_watcher = new DirectoryWatcher(this.Base);
            m_watcher.Changed += this.OnContainerChanged;
            // Only the Contents library filter is passed through. Every other value turns watcher
            // events off.
            m_watcher.EventsFilter = LibraryEventFilter.Contents == this.EventsFilter ? StorageEventFilter.Contents : StorageEventFilter.None;
            m_watcher.Enabled = true;
        }

        protected override void OnEventsDisabled()
        {
            base.OnEventsDisabled();

            if (m_watcher == null)
                return;

            m_watcher.Changed -= this.OnContainerChanged;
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

            // This keeps the same mapping as in OnEventsEnabled, so both places must change
            // together.
            m_watcher.EventsFilter = this.EventsFilter == LibraryEventFilter.Contents ? StorageEventFilter.Contents : StorageEventFilter.None;
        }

        protected abstract TCode CreateEntry(Uri path);

        /// <summary>
        /// The signature is the base uri followed by one timestamp per listed file. Saving any file
        /// changes its last write time and so the signature, while a rename that keeps the
        /// timestamp leaves it unchanged.
        /// </summary>
        public override string Signature
        {
            get
            {
                var builder = new StringBuilder();

                builder.Append(this.Base.ToString());

                foreach (var code in this.GetCodes())
                {
                    var path = code.Uri?.ToNormPath();

                    // Entries with no local path contribute their own signature instead of a file
                    // date.
                    if (string.IsNullOrEmpty(path))
                    {
                        builder.Append(code.Signature);
                        continue;
                    }

                    // FileInfo does not throw for a file deleted since the scan. It reports a
                    // fixed placeholder time, so the signature still computes.
                    var info = new FileInfo(path);
                    builder.Append(info.LastWriteTime.ToString());
                }

                // The string is joined and hashed in GetCodes order, so the same files in a
                // different order give a different signature.
                return StorageCharData.ComputeSignature(builder.ToString());
            }
        }

        /// <summary>
        /// Only the base uri is persisted. The file list is rebuilt by scanning, not read back.
        /// </summary>
        public override void Read(IReader reader)
        {
            this.ReadBase(reader, "base");
            this.UpdateBasePath();
        }

        public override void Write(IWriter writer)
        {
            this.WriteBase(writer, "base");
        }
    }
}
