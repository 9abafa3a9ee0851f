/*
 * Disposable context that prompts for storages: loading one or many, storing under a given title,
 * or getting a path. Each call takes a prompt text, and the load and store calls optionally take
 * one or several filters. Single results are nullable, so callers must handle null.
 */
using System.Collections.Generic;

namespace Rhino.Runtime.Code.Storage;

public interface IStorageSiteContext :
    System.IDisposable
{
    IStorage? Load(string prompt);
    IStorage? Load(IStorageFilter filter, string prompt);
    IStorage? Load(IEnumerable<IStorageFilter> filters, string prompt);
    IEnumerable<IStorage> LoadMany(string prompt);
    IEnumerable<IStorage> LoadMany(IStorageFilter filter, string prompt);
    IEnumerable<IStorage> LoadMany(IEnumerable<IStorageFilter> filters, string prompt);

    IStorage? Store(string prompt, string title);
    IStorage? Store(IStorageFilter filter, string prompt, string title);
    IStorage? Store(IEnumerable<IStorageFilter> filters, string prompt, string title);

    System.Uri? GetPath(string prompt);
}
