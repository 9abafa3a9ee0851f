using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;

namespace Rhino.Runtime.Code.Storage.Local
{
  /// <summary>
  /// file directory watcher.
  /// </summary>
  public class FastDirectoryWatcher
  {
    /// <summary>
    /// holds Base and every uri resolved by Watch; it outlives the watchers so re-enabling rebuilds
    /// the same set.
    /// </summary>
    private readonly HashSet<Uri> _watched = new HashSet<Uri>();

    private readonly ICollection<FileSystemWatcher> _watchers = new List<FileSystemWatcher>();

    private StorageEventFilter _filter;

    private bool _enabled = true;

    /// <summary>
    /// the master directory to watch.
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
        if (value == _enabled)
        {
          return;
        }

        _enabled = value;
        switch (_enabled)
        {
          case true:
            ResetWatchers();
            break;
          default:
            DisposeWatchers();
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

        SetWatcherFilters();
      }
    }

    /// <summary>
    /// all currently watched, in relative order from the <see cref="Base"/>.
    /// </summary>
    public IEnumerable<Uri> GetWatchedDirectories()
    {
      // the result includes Base itself.
      return _watched.AsEnumerable();
    }

    /// <summary>
    /// storage change event (usually refactoring changes).
    /// </summary>
    public event FastDirectoryWatcherEventHandler Changed;

    /// <summary>
    /// string uri path, must be a directory.
    /// </summary>
    public FastDirectoryWatcher(Uri directoryUri)
    {
      if (false == directoryUri.IsFile)
      {
        throw new InvalidDirectoryUriException(directoryUri);
      }

      _watched.Add(directoryUri);
      Base = directoryUri;

      ResetWatchers();
    }

    /// <summary>
    /// watch some other directory erlative to the <see cref="Base"/>.
    /// </summary>
    /// <param name="directoryUri">the new path to watch. Path is relative to the <see cref="Base"/>.</param>
    public void Watch(Uri directoryUri)
    {
      var watchUri = directoryUri.ToAbsoluteUri(Base);
      // a folder already in the set is ignored, so each path gets at most one watcher.
      if (false == _watched.Add(watchUri))
      {
        return;
      }

      // while disabled the uri is only recorded; re-enabling builds its watcher.
      if (false == _enabled)
      {
        return;
      }

      var watcher = CreateWatcher(watchUri);
      SetWatcherFilters(watcher);
      _watchers.Add(watcher);
    }

    /// <summary>
    /// unwatch some directory erlative to the <see cref="Base"/>.
    /// </summary>
    /// <param name="directoryUri">the new path to unwatch. Path is relative to the <see cref="Base"/>.</param>
    public void Unwatch(Uri directoryUri)
    {
      var watchUri = directoryUri.ToAbsoluteUri(Base);
      if (false == _watched.Remove(watchUri))
      {
        return;
      }

      var normPath = watchUri.ToNormPath();

      // iterates a copy since the list is changed inside the loop; there is one watcher per path,
      // so the first match ends the search.
      foreach (var watcher in _watchers.ToArray())
      {
        if (watcher.Path == normPath)
        {
          _watchers.Remove(watcher);
          DisposeWatcher(watcher);

          break;
        }
      }

      // drops every watched folder below this one; watchUri is already out of the set, so it never
      // matches itself and the recursion ends.
      foreach (var watch in _watched.ToArray())
      {
        if (watchUri.IsBaseOf(watch))
        {
          Unwatch(watch);
        }
      }
    }

    private FileSystemWatcher CreateWatcher(Uri uri)
    {
      string path = uri.ToNormPath();

      RhinoCode.Logger.Debug("Directory watcher start: " + path);

      // IncludeSubdirectories keeps its default of false, so a subfolder raises events only once
      // it is passed to Watch.
      var watcher = new FileSystemWatcher(path)
      {
        Filter = "*.*",
        NotifyFilter = NotifyFilters.FileName | NotifyFilters.DirectoryName
      };

      watcher.Created += OnChanged;
      watcher.Renamed += OnChanged;
      watcher.Deleted += OnChanged;
      watcher.EnableRaisingEvents = true;

      return watcher;
    }

    private void OnChanged(object source, FileSystemEventArgs e)
    {
      Changed?.Invoke();
    }

    private void ResetWatchers()
    {
      DisposeWatchers();

      foreach (var watch in _watched)
      {
        var watcher = CreateWatcher(watch);
        _watchers.Add(watcher);
      }

      // run after rebuilding so new watchers follow the current EventsFilter.
      SetWatcherFilters();
    }

    private void SetWatcherFilters()
    {
      foreach (var watcher in _watchers)
      {
        SetWatcherFilters(watcher);
      }
    }

    private void SetWatcherFilters(FileSystemWatcher watcher)
    {
      // handler and content flags are cleared first so repeated calls never subscribe twice and
      // leaving Contents stops content notices.
      watcher.Changed -= OnChanged;
      watcher.NotifyFilter &= ~NotifyFilters.Size;
      watcher.NotifyFilter &= ~NotifyFilters.LastWrite;

      if (StorageEventFilter.Contents == EventsFilter)
      {
        watcher.NotifyFilter |= NotifyFilters.Size;
        watcher.NotifyFilter |= NotifyFilters.LastWrite;
        watcher.Changed += OnChanged;
      }
    }

    private void DisposeWatchers()
    {
      foreach (var watcher in _watchers)
      {
        DisposeWatcher(watcher);
      }

      // only the watchers go; _watched is kept for re-enabling.
      _watchers.Clear();
    }

    private void DisposeWatcher(FileSystemWatcher watcher)
    {
      RhinoCode.Logger.Debug("Directory watcher stop: " + watcher.Path);

      watcher.EnableRaisingEvents = false;
      watcher.Changed -= OnChanged;
      watcher.Created -= OnChanged;
      watcher.Renamed -= OnChanged;
      watcher.Deleted -= OnChanged;

      watcher.Dispose();
    }
  }
}
