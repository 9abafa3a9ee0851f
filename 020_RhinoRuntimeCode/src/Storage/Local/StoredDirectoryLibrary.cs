/*
 * Exposes a local directory as a code library by scanning its files into the inherited entry list,
 * and can watch the directory for changes. Each change notification, including toggling
 * EnumerateHidden, rescans the whole tree under a write lock before the base class raises its
 * event. Subclasses choose the entry type through CreateEntry. The signature is built from file
 * timestamps, so callers can detect edits on disk without reading contents.
 */
using System;
using System.IO;
using System.Linq;
using System.Text;

using Rhino.Runtime.Code.Languages;
using Rhino.Runtime.Code.Registry;
using Rhino.Runtime.Code.Serialization;

namespace Rhino.Runtime.Code.Storage.Local
{
  /// <summary>
  /// Concrete variant that creates a plain StorageEntry for each scanned file.
  /// </summary>
  public class StoredDirectoryLibrary : StoredDirectoryLibrary<StorageEntry>
  {
    protected override StorageEntry CreateEntry(Uri path) => new StorageEntry(path);
  }

  public abstract class StoredDirectoryLibrary<TCode> : Library<TCode>, IStorageSiteLibrary
    where TCode : Template
  {
    /// <summary>
    /// Created when events are enabled and dropped when they are disabled, so null means nothing is
    /// watching the directory.
    /// </summary>
    private DirectoryWatcher _watcher;

    private bool _enumerateHidden = false;
    /// <summary>
    /// Changing this rescans at once through OnLibraryChanged; assigning the current value does
    /// nothing and raises nothing.
    /// </summary>
    public bool EnumerateHidden
    {
      get => _enumerateHidden;
      set {
        if (value == _enumerateHidden)
          return;
        _enumerateHidden = value;
        OnLibraryChanged();
      }
    }

    #region ISerializable implementation
    [DataConstructor]
    protected StoredDirectoryLibrary()
    { }
    #endregion

    protected StoredDirectoryLibrary(Uri baseUri) : this(baseUri, LanguageSpec.Any)
    {
      if (!baseUri.IsFile)
        throw new ArgumentException("baseUri must be a local directory uri");
    }
    /// <summary>
    /// Rejects non-file URIs, then fills the entry list with a full recursive scan.
    /// </summary>
    protected StoredDirectoryLibrary(Uri baseUri, LanguageSpec langSpec) : base(baseUri, langSpec)
    {
      if (!baseUri.IsFile)
        throw new ArgumentException("baseUri must be a local directory uri");
      UpdateBasePath(DirectoryFilter.Any);
    }
    protected abstract TCode CreateEntry(Uri path);

    #region events awareness

    protected override void OnLibraryChanged()
    {
      UpdateBasePath( DirectoryFilter.Any );
      base.OnLibraryChanged();
    }

    /// <summary>
    /// Rebuilds the entry list from every file under Base that matches the filter pattern,
    /// recursively. If the directory is missing, or listing fails with an IO or access error, it
    /// returns before clearing, so the previous entries stay.
    /// </summary>
    protected void UpdateBasePath(DirectoryFilter filter)
    {
      var basePath = Base.ToPath();
      if (!Directory.Exists(basePath))
        return;

      var baseInfo = new DirectoryInfo(basePath);

      m_lock.EnterWriteLock();
      try
      {
        var ignoreMatch = LanguageSpec == LanguageSpec.Any;
        var searchOption = SearchOption.AllDirectories;

        FileInfo[] files;
        try { files = baseInfo.GetFiles(filter.Filter, searchOption); }
        catch (Exception ex) when (ex is IOException || ex is UnauthorizedAccessException) { return; }
        m_codes.Clear();
        foreach (var fileInfo in files)
        {
          if (!EnumerateHidden &&
            fileInfo.Attributes.HasFlag(FileAttributes.Hidden))
            continue;

          var code = CreateEntry(new Uri(fileInfo.FullName));
          // With LanguageSpec.Any every non-hidden file is kept; otherwise an entry is built for
          // each file but kept only when its language matches.
          if (ignoreMatch || LanguageSpec.Matches(code.LanguageSpec))
            m_codes.Add(code);
        }
      }
      finally
      {
        if (m_lock.IsWriteLockHeld)
          m_lock.ExitWriteLock();
      }
    }

    protected override void OnEventsEnabled()
    {
      base.OnEventsEnabled();
      if (_watcher != null)
        return;

      // The watcher forwards its Changed event to a full rescan; a Contents library filter maps to
      // the storage contents filter, and any other value maps to the library filter.
      _watcher = new DirectoryWatcher(Base);
      _watcher.Changed += OnContainerChanged;
      _watcher.EventsFilter = LibraryEventFilter.Contents == EventsFilter ?
        StorageEventFilter.ContentsFilter :
        StorageEventFilter.LibraryFilter;
      _watcher.EnableWatcher();
    }

    protected override void OnEventsDisabled()
    {
      base.OnEventsDisabled();
      if (_watcher == null)
        return;

      _watcher.Changed -= OnContainerChanged;
      _watcher.DisableWatcher();
      _watcher = null;
    }
    protected void OnContainerChanged() => OnLibraryChanged();

    protected override void OnEventsFilterChanged()
    {
      base.OnEventsFilterChanged();
      if (_watcher == null)
        return;

      _watcher.EventsFilter = LibraryEventFilter.Contents == EventsFilter ?
        StorageEventFilter.ContentsFilter : StorageEventFilter.LibraryFilter;
    }

    #endregion

    #region ILibrary
    /// <summary>
    /// Appends the base URI and then, for each entry, the file's last write time, or the entry's
    /// own signature when it has no local path, and hashes the result; touching, adding or removing
    /// a file therefore changes it.
    /// </summary>
    public override string Signature
    {
      get
      {
        var entrySig = new StringBuilder();
        entrySig.Append(Base.ToString());

        foreach (var code in this)
        {
          var path = code.Uri?.ToPath();
          if (string.IsNullOrEmpty(path))
            entrySig.Append(code.Signature);
          else
          {
            var info = new FileInfo(path);
            entrySig.Append(info.LastWriteTime.ToString());
          }
        }
        return StorageCharData.ComputeSignature(entrySig.ToString());
      }
    }
    #endregion

    #region ISerializable implementation

    public override void Read(IReader reader) => ReadBase(reader);

    public override void Write(IWriter writer) => WriteBase(writer);

    #endregion
  }
}
