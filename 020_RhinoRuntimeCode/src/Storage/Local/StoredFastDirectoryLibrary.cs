/*
 * Presents a local directory as a library of code entries and loads it lazily: a folder waits in a
 * queue of unexpanded paths until Expand loads its files, and Reduce puts it back. m_queuedPaths
 * and m_codes are the shared state: IsExpanded, GetPaths and TraversePaths read the queue, while
 * Expand and Reduce change both under the write lock. Any library change, including a hidden-file
 * toggle or a watcher event, drops all entries and leaves only the root queued, so callers must
 * expand again. A DirectoryWatcher on Base exists only while events are enabled.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using Rhino.Runtime.Code.Serialization;

namespace Rhino.Runtime.Code.Storage.Local
{
  /// <summary>
  /// Base support for a local path directory library <see cref="ILibrary"/>.
  /// See also: <seealso cref="StoredFastDirectoryLibrary{TCode}"/>
  /// </summary>
  /// <typeparam name="TCode"><see cref="ICode"/> type</typeparam>
  public abstract class StoredFastDirectoryLibrary<TCode> : FastLibrary<TCode, DirectoryFilter>, IStorageSiteFastLibrary
    where TCode : Template
  {
    private bool _enumerateHidden;
    /// <summary>
    /// Null whenever events are off; set by OnEventsEnabled and cleared by OnEventsDisabled.
    /// </summary>
    private DirectoryWatcher _watcher;

    /// <summary>
    /// Create a new instance of <see cref="TCode"/> type from a local <see cref="System.Uri"/>.
    /// </summary>
    /// <param name="path"><see cref="System.Uri"/> for the library path (local path on disk).</param>
    /// <returns>New <see cref="TCode"/> instance.</returns>
    protected abstract TCode CreateEntry(Uri path);

    /// <summary>
    /// Setting the same value does nothing; a real change goes through OnLibraryChanged, which
    /// discards every loaded entry.
    /// </summary>
    public bool EnumerateHidden
    {
      get => _enumerateHidden;
      set
      {
        if (value == _enumerateHidden) return;
        _enumerateHidden = value;
        OnLibraryChanged();
      }
    }

    /// <summary>
    /// Paths whose contents are not loaded yet; a path listed here counts as not expanded.
    /// </summary>
    protected readonly HashSet<LibraryPath> m_queuedPaths = new HashSet<LibraryPath>();

    /// <summary>
    /// Default `de-serialization` constructor.
    /// </summary>
    [DataConstructor]
    protected StoredFastDirectoryLibrary()
    {
      // The root starts unexpanded, so the first root Expand does the initial directory scan.
      m_queuedPaths.Add(m_rootPath);
    }

    protected StoredFastDirectoryLibrary(Uri baseUri)
      : this(baseUri, Languages.LanguageSpec.Any)
    {
      if (!baseUri.IsFile)
        throw new ArgumentException(@"baseUri must be a local directory uri");
      // The chained constructor already queued the root; the HashSet ignores the repeat.
      m_queuedPaths.Add(m_rootPath);
    }

    protected StoredFastDirectoryLibrary(Uri baseUri, Languages.LanguageSpec langSpec)
      : base(baseUri, langSpec)
    {
      if (!baseUri.IsFile)
        throw new ArgumentException(@"baseUri must be a local directory uri");
      m_queuedPaths.Add(m_rootPath);
    }

    #region FastLibrary

    /// <inheritdoc />
    public override bool IsExpanded(LibraryPath path)
    {
      if (m_queuedPaths.Contains(path)) return false;
      return true;
    }

    /// <inheritdoc />
    public override void Expand(LibraryPath path)
    {
      // A root expansion rebuilds from scratch: UpdateBasePath clears everything, which re-queues
      // the root, and the next line removes it again.
      if (path.IsRoot) UpdateBasePath(DirectoryFilter.Any);
      else UpdatePath(path, DirectoryFilter.Any);
      if (m_queuedPaths.Contains(path)) m_queuedPaths.Remove(path);
    }

    /// <inheritdoc />
    public override void Expand(LibraryPath path, DirectoryFilter filter)
    {
      if (path.IsRoot) UpdateBasePath(filter);
      else UpdatePath(path, filter);
      if (m_queuedPaths.Contains(path)) m_queuedPaths.Remove(path);
    }

    /// <inheritdoc />
    public override void Reduce(LibraryPath path)
    {
      // Queued first so the path still appears in GetPaths once its codes are dropped; for the
      // root, ClearEntries also discards every queued subfolder.
      m_queuedPaths.Add(path);
      if (path.IsRoot) ClearBasePath();
      else ClearPath(path);
    }

    #endregion

    /// <inheritdoc />
    protected override IEnumerable<LibraryPath> GetPaths()
    {
      foreach (var path in base.GetPaths())
        yield return path;
      // Unexpanded subfolders are listed as well, so they can be shown before their files load;
      // the root is skipped here.
      foreach (var path in m_queuedPaths.Where(p => !p.IsRoot))
        yield return path;
    }

    /// <inheritdoc />
    protected override IEnumerable<LibraryPath> TraversePaths(LibraryPath path)
    {
      foreach (var lp in base.TraversePaths(path))
        yield return lp;
      // Only queued paths that lie below path, as decided by IsParentOf, are added.
      foreach (var q in m_queuedPaths.Where(p => !p.IsRoot && path.IsParentOf(p)))
        yield return q;
    }

    /// <inheritdoc />
    protected override void OnLibraryChanged()
    {
      // Loaded codes and queued subfolders are thrown away, so content is read again on the next
      // Expand.
      ClearEntries();
      base.OnLibraryChanged();
    }

    private void UpdateBasePath(DirectoryFilter filter)
    {
      m_lock.EnterWriteLock();
      try
      {
        ClearEntries();
        AddEntries(Base, filter);
      }
      finally
      {
        if (m_lock.IsWriteLockHeld)
          m_lock.ExitWriteLock();
      }
    }

    private void UpdatePath(LibraryPath path, DirectoryFilter filter)
    {
      m_lock.EnterWriteLock();
      try
      {
        // Relative library paths are resolved against Base; absolute ones are used as given.
        if (path.Uri.IsAbsoluteUri) AddEntries(path.Uri, filter);
        else AddEntries(new Uri(Base, path.Uri), filter);
      }
      finally
      {
        if (m_lock.IsWriteLockHeld)
          m_lock.ExitWriteLock();
      }
    }

    private void ClearBasePath()
    {
      m_lock.EnterWriteLock();
      try
      {
        ClearEntries();
      }
      finally
      {
        if (m_lock.IsWriteLockHeld)
          m_lock.ExitWriteLock();
      }
    }

    private void ClearPath(LibraryPath path)
    {
      m_lock.EnterWriteLock();
      try
      {
        // A code listed under path but missing from m_codes throws LibraryCodeMissingException,
        // and the removals made before it stay in place.
        foreach (var value in this[path])
        {
          if (!m_codes.Remove(value))
            throw new LibraryCodeMissingException(value.Id);
          OnCodeRemoved(value);
        }
      }
      finally
      {
        if (m_lock.IsWriteLockHeld)
          m_lock.ExitWriteLock();
      }
    }

    private void AddEntries(Uri uri, DirectoryFilter filter)
    {
      var path = uri.ToPath();
      // A directory that does not exist adds nothing and raises no error.
      if (!Directory.Exists(path)) return;
      var info = new DirectoryInfo(path);

      // filter.Filter is the search pattern for subfolder names and file names alike, so under a
      // narrower filter a subfolder is entered only if its own name matches.
      foreach (var directory in info.GetDirectories(filter.Filter, SearchOption.TopDirectoryOnly))
      {
        if (!EnumerateHidden && directory.Attributes.HasFlag(FileAttributes.Hidden)) continue;
        var dir = new Uri(directory.FullName.ToDirectoryPath());

        // With the Any filter a subfolder is only queued, relative to Base, for a later Expand;
        // any other filter recurses at once and loads the whole matching subtree. Example:
        // expanding the root of a folder that holds sub and a.py queues sub and adds the entry for
        // a.py.
        if (filter.IsAny) m_queuedPaths.Add(new LibraryPath(Base.GetRelativeUri(dir)));
        else AddEntries(dir, filter);
      }

      var all = LanguageSpec == Languages.LanguageSpec.Any;

      foreach (var file in info.GetFiles(filter.Filter, SearchOption.TopDirectoryOnly))
      {
        if (!EnumerateHidden && file.Attributes.HasFlag(FileAttributes.Hidden)) continue;

        var code = CreateEntry(new Uri(file.FullName));
        // An entry is created for each visible file but kept only when the library accepts any
        // language or the entry's spec matches.
        if (all || LanguageSpec.Matches(code.LanguageSpec))
          m_codes.Add(code);
      }
    }
    
    private void ClearEntries()
    {
      m_queuedPaths.Clear();
      // The root is left as the only queued path, so IsExpanded on the root is false until the
      // next root Expand.
      m_queuedPaths.Add(m_rootPath);
      m_codes.Clear();
    }
    
    protected override void OnEventsEnabled()
    {
      base.OnEventsEnabled();
      // A second enable keeps the existing watcher.
      if (_watcher != null) return;

      _watcher = new DirectoryWatcher(Base);
      _watcher.Changed += OnContainerChanged;
      // Only the Contents library filter maps to Contents; every other value watches All.
      _watcher.EventsFilter = LibraryEventFilter.Contents == EventsFilter 
        ? StorageEventFilter.Contents 
        : StorageEventFilter.All;
      _watcher.EnableWatcher();
    }

    protected override void OnEventsDisabled()
    {
      base.OnEventsDisabled();
      if (_watcher == null) return;
      _watcher.Changed -= OnContainerChanged;
      _watcher.DisableWatcher();
      // Cleared so that a later OnEventsEnabled builds a new watcher.
      _watcher = null;
    }

    protected void OnContainerChanged()
    {
      // A watcher event resets the whole library instead of updating single entries.
      OnLibraryChanged();
    }

    protected override void OnEventsFilterChanged()
    {
      base.OnEventsFilterChanged();
      if (_watcher == null) return;
      _watcher.EventsFilter = LibraryEventFilter.Contents == EventsFilter 
        ? StorageEventFilter.Contents 
        : StorageEventFilter.All;
    }

    public override void Read(IReader reader)
    {
      base.Read(reader);
      // A watcher that was active before reading is rebuilt for the read Base; otherwise the
      // watcher is created when events are enabled.
      if (_watcher == null) return;
      // Disable has to come first, because OnEventsEnabled returns early while a watcher exists.
      OnEventsDisabled();
      OnEventsEnabled();
    }
  }
}
