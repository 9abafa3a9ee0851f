/*
 * Lists a local directory lazily: entries are loaded one folder level at a time when a path is
 * expanded and dropped when it is reduced. Expanding with a match-all filter adds that folder's
 * files and queues each subfolder as a relative LibraryPath for later expansion, while a narrower
 * filter recurses at once into matching subfolders. Every change to the code list happens under
 * the write lock, and a DirectoryWatcher hooked up while events are enabled forwards file system
 * changes to OnLibraryChanged.
 */
using Rhino.Runtime.Code.Languages;
using Rhino.Runtime.Code.Registry;
using Rhino.Runtime.Code.Serialization;
using System;
using System.IO;
using System.Linq;

namespace Rhino.Runtime.Code.Storage.Local
{
  public abstract class FastDirectoryLibrary<TCode> : FastLibrary<TCode, DirectoryFilter> where TCode : Template
  {
    private DirectoryWatcher _watcher;

    protected abstract TCode CreateEntry(Uri path);

    [DataConstructor]
    protected FastDirectoryLibrary() : base () {}

    protected FastDirectoryLibrary(Uri baseUri) : this(baseUri, LanguageSpec.Any) 
    {
      if (!baseUri.IsFile)
      {
        throw new ArgumentException("baseUri must be a local directory uri");
      }
    }

    protected FastDirectoryLibrary(Uri baseUri, LanguageSpec langSpec) : base(baseUri, langSpec) 
    {
      if (!baseUri.IsFile)
      {
        throw new ArgumentException("baseUri must be a local directory uri");
      }
    }

    public override void Expand(LibraryPath path)
    {
      if (path.IsRoot)
      {
        // The root is reloaded from scratch: UpdateBasePath clears every entry before adding the
        // top level.
        UpdateBasePath(DirectoryFilter.Any);
      }
      else
      {
        // A non-root expansion adds to the existing entries without clearing anything.
        UpdatePath(path.Uri, DirectoryFilter.Any);
      }
    }

    public override void Expand(LibraryPath path, DirectoryFilter filter)
    {
      if (path.IsRoot)
      {
        UpdateBasePath(filter);
      }
      else
      {
        UpdatePath(path.Uri, filter);
      }
    }

    public override void Reduce(LibraryPath path)
    {
      if (path.IsRoot)
      {
        LockAndClear();
      }
      else
      {
        // ToArray takes a snapshot of the codes under the path so removal does not run against a
        // live query over the same collection.
        LockAndRemove(this[path].ToArray());
      }
    }

    protected void UpdateBasePath(DirectoryFilter filter)
    {
      m_lock.EnterWriteLock();

      try
      {
        m_codes.Clear();
        AddEntries(Base, filter);
      }
      finally
      {
        if (m_lock.IsWriteLockHeld)
        {
          m_lock.ExitWriteLock();
        }
      }
    }

    protected void UpdatePath(Uri uri, DirectoryFilter filter)
    {
      m_lock.EnterWriteLock();

      try
      {
        if (uri.IsAbsoluteUri)
        {
          AddEntries(uri, filter);
        }
        else
        {
          AddEntries(new Uri(Base, uri), filter);
        }
      }
      finally
      {
        if (m_lock.IsWriteLockHeld)
        {
          m_lock.ExitWriteLock();
        }
      }
    }

    private void AddEntries(Uri uri, DirectoryFilter filter)
    {
      string dirPath = uri.ToPath();
      if (!Directory.Exists(dirPath))
      {
        // A missing directory adds nothing and raises no error; exceptions from the listing calls
        // below propagate to the caller, whose finally releases the lock.
        return;
      }

      // The filter pattern applies to subfolder names too, so with a narrow filter only matching
      // subfolders are searched.
      foreach (string directory in Directory.GetDirectories(
        dirPath, filter.Filter, SearchOption.TopDirectoryOnly))
      {
        Uri dirUri = new Uri(directory.ToDirectoryPath());

        if (filter.IsAny)
        {
          // Subfolders are stored relative to Base and not descended into, leaving them for a
          // later Expand.
          m_queuedPaths.Add(new LibraryPath(Base.GetRelativeUri(dirUri)));
        }
        else
        {
          AddEntries(dirUri, filter);
        }
      }

      foreach (string file in Directory.GetFiles(
        dirPath, filter.Filter, SearchOption.TopDirectoryOnly))
      {
        TCode code = CreateEntry(new Uri(file));
        // Same language rule as the directory scan: entries with spec Any are skipped, and a
        // library spec of Any accepts all others.
        if (!(code.LanguageSpec == LanguageSpec.Any))
        {
          if (LanguageSpec == LanguageSpec.Any
            || LanguageSpec.Matches(code.LanguageSpec))
          {
            m_codes.Add(code);
          }
        }
      }
    }

    protected override void OnEventsEnabled()
    {
      base.OnEventsEnabled();

      if (_watcher != null)
      {
        return;
      }

      _watcher = new DirectoryWatcher(Base);
      _watcher.Changed += OnContainerChanged;
      _watcher.EventsFilter = (LibraryEventFilter.Contents == EventsFilter)
        ? StorageEventFilter.Broad : StorageEventFilter.Narrow;
      _watcher.EnableWatcher();
    }

    protected override void OnEventsDisabled()
    {
      base.OnEventsDisabled();

      if (_watcher is null)
      {
        return;
      }

      _watcher.Changed -= OnContainerChanged;
      _watcher.DisableWatcher();
      _watcher = null;
    }

    protected void OnContainerChanged()
    {
      OnLibraryChanged();
    }

    protected override void OnEventsFilterChanged()
    {
      base.OnEventsFilterChanged();

      if (_watcher is null)
      {
        return;
      }

      _watcher.EventsFilter = (LibraryEventFilter.Contents == EventsFilter)
        ? StorageEventFilter.Broad : StorageEventFilter.Narrow;
    }

    #region ISerializable

    public override void Read(IReader reader)
    {
      base.Read(reader);
      // No watcher is kept after reading; OnEventsEnabled creates, hooks and enables one.
      _watcher = null;
    }

    #endregion
  }
}
