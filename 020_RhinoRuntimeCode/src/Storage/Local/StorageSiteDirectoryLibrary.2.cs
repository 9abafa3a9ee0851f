/*
 * Keeps an in-memory list of entries that mirrors the files under a local directory.
 * UpdateBasePath scans the directory recursively, turns each file into an entry through
 * CreateEntry, and keeps the entries that pass the hidden-file and language checks. While events
 * are enabled, a DirectoryWatcher on the base URI calls OnLibraryChanged on every change. That
 * method rebuilds the list under the write lock and then lets the base class notify listeners.
 * Signature hashes the base URI together with file timestamps, so editing a file changes it.
 * Serialization stores only the base URI.
 */
using Rhino.Runtime.Code.Languages;
using Rhino.Runtime.Code.Serialization;
using System;
using System.IO;
using System.Text;

namespace Rhino.Runtime.Code.Storage.Local;

public abstract class StorageSiteDirectoryLibrary<TShelf, TPath, TCode> : StorageSiteLibrary<TShelf, TPath, TCode>
    where TShelf : LibraryShelf<TPath, TCode>
    where TPath : class, ILibraryPath
    where TCode : Template
{
    /// <summary>
    /// Exists only while events are enabled; it is created in OnEventsEnabled and set back to null
    /// in OnEventsDisabled.
    /// </summary>
    protected DirectoryWatcher? m_watcher;

    [DataConstructor()]
    protected StorageSiteDirectoryLibrary()
    {
    }

    protected StorageSiteDirectoryLibrary(Uri baseUri) : base(baseUri, LanguageSpec.Any)
    {
    }

    /// <summary>
    /// This constructor scans the directory immediately, so entries are available before any
    /// watcher runs.
    /// </summary>
    protected StorageSiteDirectoryLibrary(Uri baseUri, LanguageSpec querySpec) : base(baseUri, querySpec)
    {
        UpdateBasePath();
    }

    protected override void OnLibraryChanged()
    {
        // The rebuild clears and refills m_codes, so it holds the write lock for the whole
        // rebuild; listeners are notified only after the lock is released.
        m_lock.EnterWriteLock();
        try
        {
            UpdateBasePath();
        }
        finally
        {
            if (m_lock.IsWriteLockHeld)
                m_lock.ExitWriteLock();
        }

        base.OnLibraryChanged();
    }

    protected void UpdateBasePath()
    {
        var path = Base.ToPath();
        // A missing directory leaves the current entries unchanged instead of emptying them.
        if (!Directory.Exists(path))
            return;

        var dinfo = new DirectoryInfo(path);
        var enumerateAll = m_spec == LanguageSpec.Any;
        var flags = SearchOption.AllDirectories;

        FileInfo[] files;
        // An IO or access error also returns before the clear, so the previous list survives a
        // failed listing.
        try { files = dinfo.GetFiles("*.*", flags); }
        catch (Exception ex) when (ex is IOException || ex is UnauthorizedAccessException) { return; }
        m_codes.Clear();

        foreach (var f in files)
        {
            var c = CreateEntry(new Uri(f.FullName));

            // A hidden file is skipped only when EnumerateHidden is false and its entry has
            // LanguageSpec.Any; hidden files with a specific language still pass on to the spec
            // check.
            if (!EnumerateHidden && f.Attributes.HasFlag(FileAttributes.Hidden) && c.LanguageSpec == LanguageSpec.Any)
                continue;

            // With an Any query spec, every remaining entry is kept; otherwise the entry's
            // language must match m_spec.
            if (enumerateAll || m_spec.Matches(c.LanguageSpec))
            {
                m_codes.Add(c);
            }
        }
    }

    protected override void OnEventsEnabled()
    {
        base.OnEventsEnabled();
        // Prevents a second watcher, and a second Changed subscription, when events are enabled
        // twice.
        if (m_watcher != null)
            return;

        m_watcher = new DirectoryWatcher(Base);
        m_watcher.Changed += OnContainerChanged;
        // LibraryEventFilter.Contents maps to StorageEventFilter.Contents; any other filter value
        // maps to All.
        m_watcher.EventsFilter = EventsFilter == LibraryEventFilter.Contents ? StorageEventFilter.Contents : StorageEventFilter.All;
        m_watcher.Enabled = true;
    }

    protected override void OnEventsDisabled()
    {
        base.OnEventsDisabled();
        if (m_watcher == null)
            return;

        // The handler is detached before the watcher is disabled and dropped, so no late event
        // reaches OnContainerChanged.
        m_watcher.Changed -= OnContainerChanged;
        m_watcher.Enabled = false;
        m_watcher = null;
    }

    protected void OnContainerChanged()
    {
        OnLibraryChanged();
    }

    protected override void OnEventsFilterChanged()
    {
        base.OnEventsFilterChanged();
        if (m_watcher == null)
            return;

        // Keeps a running watcher in step with a changed filter, using the same mapping as
        // OnEventsEnabled.
        m_watcher.EventsFilter = EventsFilter == LibraryEventFilter.Contents ? StorageEventFilter.Contents : StorageEventFilter.All;
    }

    public override string Signature
    {
        get
        {
            // Example: a base with two files yields the base URI text plus both last-write times.
            // Touching either file changes the hashed result.
            var data = new StringBuilder();
            data.Append(Base.ToString());

            foreach (var i in GetCodes())
            {
                var path = i.Uri?.ToPath();
                if (string.IsNullOrEmpty(path))
                {
                    // Codes without a file path contribute their own signature instead of a
                    // timestamp.
                    data.Append(i.Signature);
                }
                else
                {
                    var fileInfo = new FileInfo(path);
                    data.Append(fileInfo.LastWriteTime.ToString());
                }
            }

            return StorageCharData.ComputeSignature(data.ToString());
        }
    }

    /// <summary>
    /// Entries are not serialized; they are rebuilt from disk by scanning the base directory.
    /// </summary>
    public override void Read(IReader reader)
    {
        this.ReadBase(reader, "base");
    }

    public override void Write(IWriter writer)
    {
        this.WriteBase(writer, "base");
    }
}
