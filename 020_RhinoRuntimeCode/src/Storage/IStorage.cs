/*
 * Storage location identified by a Uri, with a title, read-only, deleted and expired flags and a
 * last write time. Load, store and restore each come in direct, async and Try forms. Load and
 * store produce a StorageState, and LastState and the States list expose states of the storage.
 * Loaded, Stored and Changed events can be switched on or off with Events and narrowed with
 * EventsFilter.
 */
using System;
using System.Collections.Generic;
using System.Threading.Tasks;

namespace Rhino.Runtime.Code.Storage;

public delegate void StorageChangedEventHandler(IStorage storage, StorageChangedEventArgs args);

public interface IStorage : IEquatable<IStorage>, IDisposable
{
    Uri Uri { get; }

    string Title { get; }

    #region Properties

    bool IsReadOnly { get; }

    bool IsDeleted { get; }

    bool IsExpired { get; }

    DateTime GetLastWrite();

    #endregion

    #region Operations

    StorageState LastState { get; }

    IEnumerable<StorageState> States { get; }

    #region Load

    StorageState Load();

    Task<StorageState> LoadAsync();

    bool TryLoad(out StorageState state);

    #endregion

    #region Store

    StorageState Store(StorageData data);

    Task<StorageState> StoreAsync(StorageData data);

    bool TryStore(StorageData data, out StorageState state);

    #endregion

    #region Restore

    void Restore(StorageState state);

    Task RestoreAsync(StorageState state);

    bool TryRestore(StorageState state);

    #endregion

    #endregion

    #region Events

    event StorageEventHandler? Loaded;

    event StorageEventHandler? Stored;

    bool Events { get; set; }

    StorageEventFilter EventsFilter { get; set; }

    event StorageChangedEventHandler? Changed;

    #endregion

    /// <summary>
    /// Equality under an explicit StorageComparison, alongside the plain IEquatable form.
    /// </summary>
    bool Equals(IStorage other, StorageComparison comparisonType);
}
