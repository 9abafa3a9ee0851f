/*
 * Fills a directory-backed library from the file system and keeps it in step through a directory
 * watcher. Expanding the root clears all entries and lists the base directory; expanding another
 * path lists that directory and then watches it, while reducing a path unwatches it and removes
 * its codes. Listing runs on a worker task under the write lock, adding matching files to the
 * codes and queuing matching subdirectories instead of descending into them. The watcher is built
 * by Read or when events are enabled, and its changes are raised as library-changed notifications.
 */
using System;
using System.IO;
using System.Threading;
using System.Threading.Tasks;

using Rhino.Runtime.Code.Execution;
using Rhino.Runtime.Code.Languages;
using Rhino.Runtime.Code.Registry;
using Rhino.Runtime.Code.Serialization;

namespace Rhino.Runtime.Code.Storage.Local
{
  public abstract class StorageSiteFastDirectoryLibrary<TShelf, TPath, TCode>
    : StorageSiteFastLibrary<TShelf, TPath, TCode>
    where TShelf : LibraryShelf<TPath, TCode>
    where TPath : class, ILibraryPath
    where TCode : Template
  {
    /// <summary>
    /// Built by Read or OnEventsEnabled and set back to null by OnEventsDisabled, so other members
    /// check it for null and Watch and Unwatch calls do nothing while events are off.
    /// </summary>
    protected FastDirectoryWatcher m_watcher;

    [DataConstructor]
    protected StorageSiteFastDirectoryLibrary() { }

    protected StorageSiteFastDirectoryLibrary(Uri baseUri)
      : base(baseUri, LanguageSpec.Any) { }

    protected StorageSiteFastDirectoryLibrary(Uri baseUri, LanguageSpec querySpec)
      : base(baseUri, querySpec) { }

    #region Expansions
    protected override async Task ExpandPath(TPath path, CancellationToken token)
    {
      // The root is rebuilt from scratch, while a non-root path is listed first and only then
      // added to the watcher.
      if (path.IsRoot)
      {
        await ExpandBasePath(token);
      }
      else
      {
        await ExpandPath(path, default(CancellationToken), null);
        LockAndWatchUri(path);
      }
    }

    protected override async Task ExpandPath(TPath path, ILibraryFilter filter, CancellationToken token)
    {
      if (path.IsRoot)
      {
        await ExpandBasePath(token, filter);
      }
      else
      {
        await ExpandPath(path, token, filter);
        LockAndWatchUri(path);
      }
    }

    protected override Task ReducePath(TPath path, CancellationToken token)
    {
      if (path.IsRoot)
      {
        LockAndClearEntries();
      }
      else
      {
        // The write lock covers both unwatching and removal, so no expansion, which takes the same
        // lock, can add entries while this path's codes are being removed.
        m_lock.EnterWriteLock();
        try
        {
          // Only unwatch the path.
          m_watcher?.Unwatch(path.Uri);
          // Remove files in path from library.
          foreach (var entry in GetCodes(path))
          {
            // An exception here leaves the loop, and the finally block still releases the lock.
            if (!m_codes.Remove(entry))
            {
              throw new LibraryCodeMissingException(entry.Id);
            }
            OnCodeRemoved(entry);
          }
        }
        finally
        {
          if (m_lock.IsWriteLockHeld) { m_lock.ExitWriteLock(); }
        }
      }

      return Task.CompletedTask;
    }

    /// <summary>
    /// Clearing runs on the caller before the worker starts, so the listing always begins from an
    /// empty library.
    /// </summary>
    private Task ExpandBasePath(CancellationToken token, ILibraryFilter filter = null)
    {
      LockAndClearEntries();
      return Task.Run(() => LockAndExpandPath(Base, token, filter));
    }

    private Task ExpandPath(TPath path, CancellationToken token, ILibraryFilter filter = null)
    {
      if (path.Uri.IsAbsoluteUri)
        return Task.Run(() => LockAndExpandPath(path.Uri, token, filter));

      return Task.Run(() => LockAndExpandPath(new Uri(Base, path.Uri), token, filter));
    }

    private void LockAndExpandPath(Uri uri, CancellationToken token, ILibraryFilter filter = null)
    {
      m_lock.EnterWriteLock();
      try
      {
        ExpandPath(uri, token, filter);
      }
      finally
      {
        if (m_lock.IsWriteLockHeld) { m_lock.ExitWriteLock(); }
      }
    }

    /// <summary>
    /// Lists a single directory level: a missing directory adds nothing, and cancellation stops
    /// early, keeping whatever was already added.
    /// </summary>
    private void ExpandPath(Uri uri, CancellationToken token, ILibraryFilter filter = null)
    {
      var fullName = uri.ToPath();
      if (!Directory.Exists(fullName))
        return;

      var directoryInfo = new DirectoryInfo(fullName);

      // Get children directories.
      foreach (var dir in directoryInfo.GetDirectories("*.*", SearchOption.TopDirectoryOnly))
      {
        if (!EnumerateHidden)
        {
          if (dir.Attributes.HasFlag(FileAttributes.Hidden))
          {
            continue;
          }
        }

        // The directory URI is made relative to Base, so paths created here are stored in the
        // relative form.
        var svrUri = new Uri(dir.FullName.ToDirectoryPath());
        var relUri = Base.GetRelativeUri(svrUri);
        var path = CreatePath(relUri);

        if (filter is null || filter.Matches(path))
        {
          if (token.IsCancellationRequested)
            return;
          // Subdirectories are queued rather than expanded, so one call never descends below the
          // top level.
          m_queuedPaths.Add(path);
        }
      }

      // Get all entries.
      var anySpec = (RegistryVersionedSpec)m_spec == (RegistryVersionedSpec)LanguageSpec.Any;
      foreach (var file in directoryInfo.GetFiles("*.*", SearchOption.TopDirectoryOnly))
      {
        var entry = CreateEntry(new Uri(file.FullName));

        if (filter is null || filter.Matches(entry))
        {
          // Hidden files are skipped only when their entry reports the Any language spec, so a
          // hidden file with a specific language is still considered.
          if (!EnumerateHidden && file.Attributes.HasFlag(FileAttributes.Hidden) &&
            (RegistryVersionedSpec)entry.LanguageSpec == (RegistryVersionedSpec)LanguageSpec.Any)
            continue;

          if (token.IsCancellationRequested)
            return;

          // With an Any query spec every entry passes; otherwise the entry's language spec must
          // match the query spec.
          if (anySpec || m_spec.Matches(entry.LanguageSpec))
            m_codes.Add(entry);
        }
      }
    }
    #endregion

    #region Events

    protected override void OnEventsEnabled()
    {
      base.OnEventsEnabled();

      // Start watching the uri for changes, reusing a watcher built by Read. The handler is
      // removed first so a second enable does not subscribe it twice.
      if (m_watcher is null)
        m_watcher = new FastDirectoryWatcher(Base);
      m_watcher.Changed -= OnContainerChanged;
      m_watcher.Changed += OnContainerChanged;
      // The Contents library filter maps to the storage Contents filter; any other filter maps to
      // All.
      m_watcher.EventsFilter = LibraryEventFilter.Contents == EventsFilter
        ? StorageEventFilter.Contents
        : StorageEventFilter.All;
      m_watcher.Enabled = true;
    }

    protected override void OnEventsDisabled()
    {
      base.OnEventsDisabled();

      if (m_watcher is null)
        return;

      // Stop watching the uri for changes.
      m_watcher.Changed -= OnContainerChanged;
      m_watcher.Enabled = false;
      // Dropping the watcher makes later Watch and Unwatch calls no-ops until events are enabled
      // again, which builds a new one.
      m_watcher = default;
    }

    protected void OnContainerChanged()
    {
      OnLibraryChanged();
    }

    protected override void OnEventsFilterChanged()
    {
      base.OnEventsFilterChanged();

      if (m_watcher is null)
        return;

      m_watcher.EventsFilter = LibraryEventFilter.Contents == EventsFilter
        ? StorageEventFilter.Contents
        : StorageEventFilter.All;
    }
    #endregion

    /// <summary>
    /// Watching takes the write lock so it cannot run alongside expansions and reductions that use
    /// the same watcher.
    /// </summary>
    private void LockAndWatchUri(TPath path)
    {
      m_lock.EnterWriteLock();
      try
      {
        m_watcher?.Watch(path.Uri);
      }
      finally
      {
        if (m_lock.IsWriteLockHeld) { m_lock.ExitWriteLock(); }
      }
    }

    public override void Read(IReader reader)
    {
      base.Read(reader);
      // Built after the base has read its state, so the watcher is bound to the restored Base and
      // OnEventsEnabled reuses it.
      m_watcher = new FastDirectoryWatcher(Base);
    }
  }
}
