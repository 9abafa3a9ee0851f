/*
 * Lists the files under a local directory as library entries, rescanning the whole tree on
 * construction and whenever the library changes. A subclass turns each file Uri into an entry
 * through CreateEntry, and an entry is kept only when it has a language matching the library's.
 * While events are enabled a DirectoryWatcher on the base directory calls back into
 * OnLibraryChanged, so file system changes lead to a rescan.
 */
using Rhino.Runtime.Code.Languages;
using Rhino.Runtime.Code.Registry;
using Rhino.Runtime.Code.Serialization;
using System;
using System.IO;

namespace Rhino.Runtime.Code.Storage.Local
{
  public abstract class DirectoryLibrary<TCode> : Library<TCode> where TCode : Template
  {
    private DirectoryWatcher _watcher;

    protected abstract TCode CreateEntry(Uri path);

    [DataConstructor]
    protected DirectoryLibrary() : base () {}

    /// <summary>
    /// Hands off to the two-argument constructor, which validates the Uri and performs the first
    /// scan before this body runs.
    /// </summary>
    protected DirectoryLibrary(Uri baseUri) : this(baseUri, LanguageSpec.Any) 
    {
      if (!baseUri.IsFile)
      {
        throw new ArgumentException("baseUri must be a local directory uri");
      }
    }

    protected DirectoryLibrary(Uri baseUri, LanguageSpec langSpec) : base(baseUri, langSpec) 
    {
      if (!baseUri.IsFile)
      {
        throw new ArgumentException("baseUri must be a local directory uri");
      }
      
      UpdateBasePath();
    }

    protected override void OnLibraryChanged()
    {
      // Rescans before the base handling so the code list is current when the change is passed on.
      UpdateBasePath();
      base.OnLibraryChanged();
    }

    protected void UpdateBasePath()
    {
      // When the directory is missing nothing is cleared, so previously scanned entries remain.
      if (Directory.Exists(Base.ToPath()))
      {
        m_lock.EnterWriteLock();

        try
        {
          SearchOption search = SearchOption.AllDirectories;
          string[] files;
          // If listing fails the method returns before Clear, keeping the old entries; the finally
          // block still releases the write lock.
          try { files = Directory.GetFiles(Base.ToPath(), "*.*", search); }
          catch (Exception ex) when (ex is IOException || ex is UnauthorizedAccessException) { return; }
          m_codes.Clear();

          foreach (string file in files)
          {
            TCode code = CreateEntry(new Uri(file));
            // Files whose language resolves to Any are skipped; a library whose spec is Any
            // accepts every other file.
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
        finally
        {
          if (m_lock.IsWriteLockHeld)
          {
            m_lock.ExitWriteLock();
          }
        }
      }
    }

    protected override void OnEventsEnabled()
    {
      base.OnEventsEnabled();

      // Returning early keeps a single watcher with a single handler attached when events are
      // enabled more than once.
      if (_watcher != null)
      {
        return;
      }

      _watcher = new DirectoryWatcher(Base);
      _watcher.Changed += OnContainerChanged;
      // Contents filtering maps to the watcher's Broad filter, any other setting to Narrow.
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
      ReadBase(reader);
    }

    public override void Write(IWriter writer)
    {
      WriteBase(writer);
    }

    #endregion
  }
}
