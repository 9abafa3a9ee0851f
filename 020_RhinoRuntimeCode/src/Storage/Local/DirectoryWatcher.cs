/*
 * Watches one local directory, given as a file URI, and raises the argument-less Changed event
 * when entries directly inside it are created, renamed or deleted. Setting EventsFilter to
 * Contents widens this to subfolders and to size and last-write changes. The constructor and
 * Enabled drive ResetWatcher, which replaces the single FileSystemWatcher, while DisposeWatcher
 * tears it down.
 */
using System;
using System.IO;

namespace Rhino.Runtime.Code.Storage.Local
{
  /// <summary>
  /// file directory watcher.
  /// </summary>
  public class DirectoryWatcher
  {
    private FileSystemWatcher _fswatcher;

    private StorageEventFilter _filter;

    /// <summary>
    /// Starts true, so the constructor begins watching at once.
    /// </summary>
    private bool _enabled = true;

    /// <summary>
    /// the directory to watch.
    /// </summary>
    public Uri Base { get; }

    /// <summary>
    /// enable the filter.
    /// </summary>
    public bool Enabled
    {
      get => _enabled;
      set
      {
        // Skipping an unchanged value avoids rebuilding a running watcher.
        if (value == _enabled)
        {
          return;
        }

        _enabled = value;
        switch (_enabled)
        {
          case true:
            ResetWatcher();
            break;
          default:
            DisposeWatcher();
            break;
        }
      }
    }

    /// <summary>
    /// the events to watch.
    /// </summary>
    public StorageEventFilter EventsFilter
    {
      get => _filter;
      set
      {
        _filter = value;

        // A live watcher gets the new filter at once; while disabled, ResetWatcher applies it when
        // watching resumes.
        ResetWatcherFilters();
      }
    }

    /// <summary>
    /// storage change event (usually refactoring changes).
    /// </summary>
    public event DirectoryWatcherEventHandler Changed;

    /// <summary>
    /// string uri path, must be a directory.
    /// </summary>
    public DirectoryWatcher(Uri directoryUri)
    {
      // Only file-scheme URIs can map to a local path for FileSystemWatcher.
      if (false == directoryUri.IsFile)
      {
        throw new InvalidDirectoryUriException(directoryUri);
      }

      Base = directoryUri;

      ResetWatcher();
    }

    private void OnChanged(object source, FileSystemEventArgs e)
    {
      Changed?.Invoke();
    }

    private void ResetWatcher()
    {
      // Dropping any existing watcher first keeps at most one alive.
      DisposeWatcher();

      var path = Base.ToNormPath();

      RhinoCode.Logger.Debug("Directory watcher start: " + path);

      _fswatcher = new FileSystemWatcher(path)
      {
        Filter = "*.*",
        NotifyFilter = NotifyFilters.FileName | NotifyFilters.DirectoryName,
        IncludeSubdirectories = false
      };

      _fswatcher.Created += OnChanged;
      _fswatcher.Renamed += OnChanged;
      _fswatcher.Deleted += OnChanged;

      _fswatcher.EnableRaisingEvents = true;

      // Runs after the base setup so EventsFilter layers its extra flags on top of it.
      ResetWatcherFilters();
    }

    private void ResetWatcherFilters()
    {
      if (_fswatcher == null)
      {
        return;
      }

      // Unhooking before the optional re-hook keeps the handler from being attached twice over
      // repeated calls.
      _fswatcher.Changed -= OnChanged;
      _fswatcher.NotifyFilter &= ~NotifyFilters.Size;
      _fswatcher.NotifyFilter &= ~NotifyFilters.LastWrite;

      if (StorageEventFilter.Contents == EventsFilter)
      {
        _fswatcher.IncludeSubdirectories = true;
        _fswatcher.NotifyFilter |= NotifyFilters.Size;
        _fswatcher.NotifyFilter |= NotifyFilters.LastWrite;
        _fswatcher.Changed += OnChanged;
      }
    }

    private void DisposeWatcher()
    {
      // A null watcher means it is already stopped, so the call does nothing.
      if (_fswatcher == null)
      {
        return;
      }

      RhinoCode.Logger.Debug($"Directory watcher stop: {Base}");

      _fswatcher.EnableRaisingEvents = false;
      _fswatcher.Changed -= OnChanged;
      _fswatcher.Created -= OnChanged;
      _fswatcher.Renamed -= OnChanged;
      _fswatcher.Deleted -= OnChanged;

      _fswatcher.Dispose();
      _fswatcher = null;
    }
  }
}
