/*
 * Uri-based operations on a storage site: existence, file attributes, loading, making, moving and
 * removing. Load, Make, Move and Remove each have a Try form returning a bool.
 */
using System;
using System.IO;
using Rhino.Runtime.Code.Logging;

namespace Rhino.Runtime.Code.Storage;

public interface IStorageSiteOps
{
    bool IsReadOnly { get; }

    bool Exists(Uri uri);

    FileAttributes GetAttributes(Uri uri);

    IStorage Load(Uri uri);

    bool Make(Uri uri);

    bool Move(Uri fromUri, Uri toUri);

    bool Remove(Uri uri);

    bool TryLoad(Uri uri, out IStorage storage);

    bool TryMake(Uri uri);

    bool TryMove(Uri fromUri, Uri toUri);

    bool TryRemove(Uri uri);
}
