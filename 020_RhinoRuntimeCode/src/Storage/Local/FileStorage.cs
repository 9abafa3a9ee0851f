/*
 * Backs a storage entry with one local file, reading and writing its bytes through path helpers.
 * While storage events are enabled, a FileSystemWatcher on the file's directory, filtered to the
 * file's name, calls handlers. These handlers update the path, Uri, title and read-only, expired
 * and deleted flags, then raise the base storage events. Saves switch the watcher's events off so
 * the storage's own writes are not reported as outside changes. The watcher is built when events
 * are enabled, rebuilt after a rename, and disposed when events are disabled or the object is
 * disposed.
 */
using System;
using System.IO;
using System.Threading.Tasks;

namespace Rhino.Runtime.Code.Storage.Local
{
  public class FileStorage : Storage
  {
    public FileStorage(string filePath)
    : this(filePath.ToUri())
    {
    }

    protected string m_localPath = string.Empty;

    public FileStorage(Uri uri)
    : base(uri)
    {
      // Only file Uris are accepted; any other scheme throws before the path is normalized.
      if (!uri.IsFile)
      {
        throw new Exception($"\"{uri}\" is not a file path");
      }

      m_localPath = uri.ToNormPath();
      CheckReadOnly();
    }

    public override DateTime GetLastWrite()
    {
      if (File.Exists(m_localPath))
      {
        return File.GetLastWriteTime(m_localPath).ToUniversalTime();
      }

      throw new StorageException($"File does not exist at {m_localPath}");
    }

    protected override StorageData LoadData()
    {
      var bytes = m_localPath.ReadFile();
      return new StorageData(bytes);
    }

    protected override void StoreData(StorageData data)
    {
      if (null != m_fswatcher)
      {
        m_fswatcher.EnableRaisingEvents = false;
      }

      // The finally turns events back on even when the write throws, so a failed save never leaves
      // the watcher silent.
      try
      {
        m_localPath.WriteFile(data.Bytes);
      }
      finally
      {
        if (null != m_fswatcher)
        {
          m_fswatcher.EnableRaisingEvents = true;
        }
      }
    }

    protected override async Task<StorageData> LoadDataAsync()
    {
      var bytes = await m_localPath.ReadFileAsync();
      return new StorageData(bytes);
    }

    protected override async Task StoreDataAsync(StorageData data)
    {
      if (null != m_fswatcher)
      {
        m_fswatcher.EnableRaisingEvents = false;
      }

      try
      {
        await m_localPath.WriteFileAsync(data.Bytes);
      }
      finally
      {
        if (null != m_fswatcher)
        {
          m_fswatcher.EnableRaisingEvents = true;
        }
      }
    }

    protected override void OnEventFilterChanged()
    {
      base.OnEventFilterChanged();

      // Brings the watcher's notify filter in line with the new EventsFilter; it does nothing when
      // no watcher exists.
      ResetWatcherFilters();
    }

    protected override void OnEventsEnabled()
    {
      base.OnEventsEnabled();

      // A watcher that is already running is kept, not rebuilt.
      if (null == m_fswatcher)
      {
        ResetWatcher();
      }
    }

    protected override void OnEventsDisabled()
    {
      base.OnEventsDisabled();

      if (null != m_fswatcher)
      {
        DisposeWatcher();
      }
    }

    protected virtual void OnChanged(object source, FileSystemEventArgs e)
    {
      // Events for a path with no file are ignored here; deletion is handled by OnDeleted.
      if (File.Exists(e.FullPath))
      {
        var uri = e.FullPath.ToUri();
        if (null != uri)
        {
          m_localPath = uri.ToNormPath();

          // The old read-only flag is kept before CheckReadOnly, so a change can be raised as its
          // own event after the change event.
          bool oldReadOnly = IsReadOnly;

          SetUriAndTitle(uri);
          CheckReadOnly();

          IsExpired = true;
          IsDeleted = false;

          OnStorageChanged(uri);

          if (oldReadOnly != IsReadOnly)
            OnStorageReadOnlyChanged(uri, oldReadOnly);
        }
      }
    }

    protected virtual void OnRenamed(object source, RenamedEventArgs e)
    {
      if (File.Exists(e.FullPath))
      {
        var uri = e.FullPath.ToUri();
        if (null != uri)
        {
          m_localPath = uri.ToNormPath();

          SetUriAndTitle(uri);

          IsDeleted = false;

          // The watcher must be rebuilt because its Filter still holds the old file name and would
          // miss events for the new one.
          ResetWatcher();

          OnStorageRenamed(e.OldFullPath.ToUri(), uri);
        }
      }
    }

    protected virtual void OnDeleted(object source, FileSystemEventArgs e)
    {
      var uri = e.FullPath.ToUri();
      if (null != uri)
      {
        m_localPath = uri.ToNormPath();

        // If a file exists at the path again, the event is dropped, but m_localPath has already
        // been updated.
        if (File.Exists(e.FullPath)) return;

        SetUriAndTitle(uri);

        IsExpired = true;
        IsDeleted = true;

        OnStorageDeleted(uri);
      }
    }

    protected virtual void OnCreated(object source, FileSystemEventArgs e)
    {
      if (File.Exists(e.FullPath))
      {
        var uri = e.FullPath.ToUri();
        if (null != uri)
        {
          m_localPath = uri.ToNormPath();

          bool oldReadOnly = IsReadOnly;

          SetUriAndTitle(uri);
          CheckReadOnly();

          IsDeleted = false;

          OnStorageCreated(uri);

          if (oldReadOnly != IsReadOnly)
            OnStorageReadOnlyChanged(uri, oldReadOnly);
        }
      }
    }

    protected virtual void ResetWatcher()
    {
      DisposeWatcher();

      // With no file to watch, the storage stays without a watcher, since the old one is already
      // disposed.
      if (!File.Exists(m_localPath))
      {
        RhinoCode.Logger.Debug("Failed enabling watcher on a missing file: " + m_localPath);
        return;
      }

      RhinoCode.Logger.Debug("File watcher start: " + m_localPath);

      string directory = Path.GetDirectoryName(m_localPath);
      string filename = Path.GetFileName(m_localPath);

      m_fswatcher = new FileSystemWatcher(directory)
      {
        NotifyFilter = NotifyFilters.FileName | NotifyFilters.DirectoryName | NotifyFilters.LastWrite,
        Filter = filename
      };

      m_fswatcher.Changed += OnChanged;
      m_fswatcher.Renamed += OnRenamed;
      m_fswatcher.Deleted += OnDeleted;
      m_fswatcher.Created += OnCreated;

      m_fswatcher.EnableRaisingEvents = true;

      ResetWatcherFilters();
    }

    protected virtual void ResetWatcherFilters()
    {
      if (null == m_fswatcher)
        return;

      // Attribute and security changes never raise events, and Size and LastWrite are added only
      // when EventsFilter is Contents. LastWrite is already in the filter from ResetWatcher and is
      // never removed, so it stays on either way.
      m_fswatcher.NotifyFilter &= ~NotifyFilters.Attributes;
      m_fswatcher.NotifyFilter &= ~NotifyFilters.Security;

      if (StorageEventFilter.Contents == EventsFilter)
      {
        m_fswatcher.NotifyFilter |= NotifyFilters.Size;
        m_fswatcher.NotifyFilter |= NotifyFilters.LastWrite;
      }
    }

    protected virtual void DisposeWatcher()
    {
      if (null == m_fswatcher) return; // already stopped

      RhinoCode.Logger.Debug("File watcher stop: " + m_localPath);

      // Events are stopped and the handlers detached before Dispose, so no further callbacks reach
      // this storage.
      m_fswatcher.EnableRaisingEvents = false;

      m_fswatcher.Changed -= OnChanged;
      m_fswatcher.Renamed -= OnRenamed;
      m_fswatcher.Deleted -= OnDeleted;
      m_fswatcher.Created -= OnCreated;

      m_fswatcher.Dispose();
      m_fswatcher = null;
    }

    protected virtual void CheckReadOnly()
    {
      if (File.Exists(m_localPath))
      {
        IsReadOnly = new FileInfo(m_localPath).IsReadOnly;
      }
      else
      {
        // A missing file counts as writable.
        IsReadOnly = false;
      }
    }

    protected override void Dispose(bool disposing)
    {
      // The watcher is released only on explicit disposal, not on the finalizer path.
      if (disposing)
        DisposeWatcher();

      base.Dispose(disposing);
    }

    protected FileSystemWatcher m_fswatcher;
  }
}
