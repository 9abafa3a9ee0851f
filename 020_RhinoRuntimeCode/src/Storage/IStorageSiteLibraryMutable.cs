using System;
using System.IO;

namespace Rhino.Runtime.Code.Storage
{
  /// <summary>
  /// A library of a storage site whose files and folders can be made, moved and removed.
  /// </summary>
  public interface IStorageSiteLibraryMutable : IStorageSiteLibrary
  {
    bool IsReadOnly { get; }

    FileAttributes GetAttributes(Uri uri);
    bool Exists(Uri uri);
    IStorage Load(Uri uri);
    bool Make(Uri uri);
    bool Move(Uri fromUri, Uri toUri);
    bool Remove(Uri uri);

    bool TryLoad(Uri uri, out IStorage storage);
    bool TryMake(Uri uri);
    bool TryMove(Uri fromUri, Uri toUri);
    bool TryRemove(Uri uri);
  }
}
