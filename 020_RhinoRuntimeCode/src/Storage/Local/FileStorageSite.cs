/*
 * Serves absolute file Uris from the local file system, mapping each Uri to a normalized path. An
 * existing file is offered as a one-entry library and an existing directory as a directory
 * library. Files load as FileStorage, while create, move and remove calls go straight to file or
 * directory operations. Relative and non-file Uris are rejected or reported as absent.
 */
using System;
using IO = System.IO;
using Rhino.Runtime.Code.Languages;

namespace Rhino.Runtime.Code.Storage.Local
{
  public abstract class FileStorageSite : StorageSite<FileStorage>
  {
    protected FileStorageSite()
    : base(new string[] { Uri.UriSchemeFile })
    {
    }

    public override bool IsReadOnly { get; }

    public override bool IsBaseOf(Uri uri, out Uri baseUri)
    {
      baseUri = null;
      if (IsAbsoluteFileUri(uri))
      {
        // Every absolute file Uri shares the one empty file Uri as its base.
        baseUri = StorageExtensions.EmptyFileUri;
        return true; // Base Uri is file:///
      }
      return false;
    }

    public override IStorageSiteLibrary Query(Uri uri, LanguageSpec querySpec)
    {
      if (IsAbsoluteFileUri(uri))
      {
        var path = uri.ToNormPath();

        // A file is checked before a directory; a path that is neither throws.
        if (IO.File.Exists(path))
          return new SiteTemplateLibrary<StorageEntry>(uri, new StorageEntry(uri));

        if (IO.Directory.Exists(path))
          return new DirectoryLibraryMutable(uri, querySpec);

        throw new StorageSiteException($"Uri does not exist ({uri})", uri);
      }
      throw new StorageSiteException($"Uri must be absolute ({uri})", uri);
    }

    public override IStorageSiteFastLibrary QueryFast(Uri uri, LanguageSpec querySpec)
    {
      if (IsAbsoluteFileUri(uri))
      {
        var path = uri.ToNormPath();

        if (IO.File.Exists(path))
          return new SiteTemplateFastLibrary<StorageEntry>(uri, new StorageEntry(uri));

        if (IO.Directory.Exists(path))
          return new FastDirectoryLibraryMutable(uri, querySpec);

        throw new StorageSiteException($"Uri does not exist ({uri})", uri);
      }
      throw new StorageSiteException($"Uri must be absolute ({uri})", uri);
    }

    public override IO.FileAttributes GetAttributes(Uri uri)
    {
      if (uri.TryGetFileInfo(out var info))
      {
        return info.Attributes;
      }

      // Offline is returned when no file info is found, instead of throwing.
      return IO.FileAttributes.Offline;
    }

    public override bool Exists(Uri uri)
    {
      if (IsAbsoluteFileUri(uri))
      {
        var path = uri.ToNormPath();
        return IO.Directory.Exists(path) || IO.File.Exists(path);
      }
      return false;
    }

    public override FileStorage Load(Uri uri)
    {
      try
      {
        return new FileStorage(uri);
      }
      catch (Exception ex)
      {
        // Constructor failures, such as a non-file Uri, are thrown again wrapped with the Uri.
        throw new StorageSiteException($"Error loading from {uri}", uri, ex);
      }
    }

    public override bool Make(Uri uri)
    {
      var path = uri.ToNormPath();
      // Collection Uris become directories and all others become files; the result is true
      // whenever no exception escapes.
      if (uri.IsCollectionUri())
      {
        path.EnsureDirectory();
      }
      else
      {
        path.EnsureFile();
      }
      return true;
    }

    public override bool Move(Uri uri, Uri newUri)
    {
      var path = uri.ToNormPath();
      // Returns false when nothing exists at the source path; an existing target surfaces as an
      // I/O exception from the move.
      if (IO.File.Exists(path))
      {
        IO.File.Move(path, newUri.ToNormPath());
        return true;
      }
      if (IO.Directory.Exists(path))
      {
        IO.Directory.Move(path, newUri.ToNormPath());
        return true;
      }
      return false;
    }

    public override bool Remove(Uri uri)
    {
      var path = uri.ToNormPath();
      path.Delete();
      // Reports success whenever Delete returns.
      return true;
    }

    /// <summary>
    /// Relative Uris fail the first check before IsFile is read, since IsFile throws on a relative
    /// Uri.
    /// </summary>
    protected static bool IsAbsoluteFileUri(Uri uri) => uri.IsAbsoluteUri && uri.IsFile;
  }
}
