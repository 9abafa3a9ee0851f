/*
 * Abstract base for a storage location named by a Uri; derived classes supply the actual reads and
 * writes through LoadData, StoreData and their async forms. Each successful load or store becomes
 * a StorageState that is kept as LastState and added to a short history, which Restore can write
 * back. Load and LoadAsync only read when the state is still Init or IsExpired is set, and
 * otherwise return the cached LastState. Synchronous IO runs under a monitor lock, async IO under
 * a one-slot semaphore, and Loaded, Stored and Changed events report the results.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading;
using System.Threading.Tasks;

namespace Rhino.Runtime.Code.Storage
{
  public abstract class Storage : IStorage, IEquatable<IStorage>, IDisposable
  {
    /// <summary>
    /// History of at most 10 states; once full, each new push drops the oldest entry.
    /// </summary>
    protected readonly LimitedStack<StorageState> m_states = new LimitedStack<StorageState>(10);
    public IEnumerable<StorageState> States
    {
      // Ordered by TimeStamp rather than push order; each call builds a new query over the live
      // stack.
      get { return m_states.OrderBy(s => s.TimeStamp); }
    }

    protected readonly object m_ioLock = new object();
    /// <summary>
    /// A one-slot semaphore stands in for lock in the async methods, because a lock statement
    /// cannot span an await.
    /// </summary>
    protected readonly SemaphoreSlim m_ioAsyncLock = new SemaphoreSlim(1, 1);

    public bool IsReadOnly { get; protected set; }
    public bool IsDeleted { get; protected set; }
    public bool IsExpired { get; protected set; }

    protected Storage() { }
    protected Storage(Uri uri)
    {
      if (uri == null) throw new ArgumentNullException(nameof(uri));

      // Starting from an Init state makes the first Load actually read. The parameterless
      // constructor leaves LastState null, so derived classes using it must set LastState, for
      // example through InitState, before Load reads LastState.Event.
      LastState = StorageState.Init(uri);
      SetUriAndTitle(uri);
    }

    public Uri Uri { get; protected set; } = StorageExtensions.EmptyUri;
    public string Title { get; protected set; } = string.Empty;

    abstract public DateTime GetLastWrite();
    abstract protected StorageData LoadData();
    abstract protected void StoreData(StorageData data);
    abstract protected Task<StorageData> LoadDataAsync();
    abstract protected Task StoreDataAsync(StorageData data);

    public StorageState LastState { get; protected set; }

    #region Events

    public event StorageEventHandler Loaded;
    public event StorageEventHandler Stored;
    public event StorageChangedEventHandler Changed;

    protected virtual void OnStorageLoaded() => Loaded?.Invoke(this);
    protected virtual void OnStorageStored() => Stored?.Invoke(this);
    protected virtual void OnStorageReadOnlyChanged(Uri uri, bool before) => Changed?.Invoke(this, new StorageReadOnlyChangedEventArgs(uri, before, IsReadOnly));
    protected virtual void OnStorageChanged(Uri uri) => Changed?.Invoke(this, new StorageChangedEventArgs(StorageChangeKind.Changed, uri));
    protected virtual void OnStorageRenamed(Uri from, Uri to) => Changed?.Invoke(this, new StorageRenamedEventArgs(from, to));
    protected virtual void OnStorageDeleted(Uri uri) => Changed?.Invoke(this, new StorageChangedEventArgs(StorageChangeKind.Deleted, uri));
    protected virtual void OnStorageCreated(Uri uri) => Changed?.Invoke(this, new StorageChangedEventArgs(StorageChangeKind.Created, uri));

    protected void SetUriAndTitle(Uri uri)
    {
      Uri = uri;
      Title = Uri.GetName();
    }

    protected void InitState(Uri uri)
    {
      LastState = StorageState.Init(uri);
    }

    protected bool m_events = false;
    protected StorageEventFilter m_eventsfilter = StorageEventFilter.Contents;

    /// <summary>
    /// The setter calls the enable or disable hook on every assignment, even when the value does
    /// not change.
    /// </summary>
    public bool Events
    {
      get => m_events;
      set
      {
        m_events = value;
        if (m_events) OnEventsEnabled();
        else OnEventsDisabled();
      }
    }

    public StorageEventFilter EventsFilter
    {
      get => m_eventsfilter;
      set
      {
        m_eventsfilter = value;
        OnEventFilterChanged();
      }
    }

    protected virtual void OnEventFilterChanged() { }

    protected virtual void OnEventsEnabled() { }

    protected virtual void OnEventsDisabled() { }
    #endregion

    #region IO

    #region Core IO

    /// <summary>
    /// Example: after construction the Event is Init, so the first call reads data and records a
    /// Load state. Later calls return the cached LastState until derived code sets IsExpired, and
    /// the next read is then recorded as Reload. OnStorageLoaded sits inside the try, so an
    /// exception from a Loaded handler is also wrapped in StorageException.
    /// </summary>
    public StorageState Load()
    {
      if (IsExpired || LastState.Event == StorageEvent.Init)
      {
        try
        {
          lock (m_ioLock)
          {
            var eventKind = IsExpired ? StorageEvent.Reload : StorageEvent.Load;
            var data = LoadData();
            LastState = new StorageState(Uri, data, eventKind);
            RegisterState(LastState);
            IsExpired = false;
          }
          OnStorageLoaded();
        }
        catch (Exception ex)
        {
          throw new StorageException($"Error loading from {Uri}", ex);
        }
      }
      return LastState;
    }

    public StorageState Store(StorageData data)
    {
      try
      {
        lock (m_ioLock)
        {
          // LastState is replaced before StoreData runs. If StoreData throws, LastState already
          // holds the new data, but the state is not added to the history.
          LastState = new StorageState(Uri, data, StorageEvent.Store);
          StoreData(data);
          RegisterState(LastState);
          IsExpired = false;
          IsDeleted = false;
        }
        OnStorageStored();
        return LastState;
      }
      catch (Exception ex)
      {
        throw new StorageException($"Error storing to {Uri}", ex);
      }
    }

    /// <summary>
    /// Only a state found in the history by Equals can be restored. Its data is written back as
    /// LastState without adding a new history entry or clearing IsExpired. The
    /// StorageStateException for an unknown state is thrown outside the try, so it is not wrapped.
    /// </summary>
    public void Restore(StorageState state)
    {
      var previousState = States.FirstOrDefault(s => s.Equals(state));
      if (previousState != null)
      {
        try
        {
          lock (m_ioLock)
          {
            LastState = state;
            StoreData(state.Data);
          }
          OnStorageStored();
        }
        catch (Exception ex)
        {
          throw new StorageException($"Error reverting {Uri} to {state}", ex);
        }
      }
      else throw new StorageStateException("Unknown storage state");
    }

    /// <summary>
    /// Every exception is swallowed here; on failure the method returns false and storageState
    /// stays null.
    /// </summary>
    public bool TryLoad(out StorageState storageState)
    {
      storageState = null;
      try
      {
        storageState = Load();
        return true;
      }
      catch
      {
      }
      return false;
    }

    public bool TryStore(StorageData data, out StorageState storageState)
    {
      storageState = null;
      try
      {
        storageState = Store(data);
        return true;
      }
      catch
      {
      }
      return false;
    }

    public bool TryRestore(StorageState state)
    {
      try
      {
        Restore(state);
        return true;
      }
      catch
      {
      }
      return false;
    }
    #endregion

    #region Async API
    public async Task<StorageState> LoadAsync()
    {
      // The expiry check runs before the semaphore is taken, so two concurrent callers can both
      // pass it and both read.
      if (IsExpired || LastState.Event == StorageEvent.Init)
      {
        await m_ioAsyncLock.WaitAsync();
        try
        {
          var eventKind = IsExpired ? StorageEvent.Reload : StorageEvent.Load;
          var data = await LoadDataAsync();
          LastState = new StorageState(Uri, data, eventKind);
          RegisterState(LastState);
          IsExpired = false;
          OnStorageLoaded();
        }
        catch (Exception ex)
        {
          throw new StorageException($"Error loading from {Uri}", ex);
        }
        finally
        {
          m_ioAsyncLock.Release();
        }
      }
      return LastState;
    }

    public async Task<StorageState> StoreAsync(StorageData data)
    {
      await m_ioAsyncLock.WaitAsync();
      try
      {
        LastState = new StorageState(Uri, data, StorageEvent.Store);
        await StoreDataAsync(data);
        RegisterState(LastState);
        IsExpired = false;
        IsDeleted = false;
        OnStorageStored();
        return LastState;
      }
      catch (Exception ex)
      {
        throw new StorageException($"Error storing to {Uri}", ex);
      }
      finally
      {
        m_ioAsyncLock.Release();
      }
    }

    public async Task RestoreAsync(StorageState state)
    {
      var previousState = States.FirstOrDefault(s => s.Equals(state));
      if (previousState != null)
      {
        await m_ioAsyncLock.WaitAsync();
        try
        {
          LastState = state;
          // The synchronous StoreData is called here while the async semaphore is held.
          StoreData(state.Data);
          OnStorageStored();
        }
        catch (Exception ex)
        {
          throw new StorageException($"Error reverting {Uri} to {state}", ex);
        }
        finally
        {
          m_ioAsyncLock.Release();
        }
      }
      else throw new StorageStateException("Unknown storage state");
    }
    #endregion
    #endregion

    #region API

    /// <summary>
    /// A state that is already recorded is ignored. If the newest entry holds equal Data, it is
    /// replaced, so a run of identical contents keeps only its latest state. Example: [A(d1)] plus
    /// B(d1) gives [B], and then C(d2) gives [B, C].
    /// </summary>
    protected virtual void RegisterState(StorageState state)
    {
      if (m_states.Any(s => s.Equals(state))) return;
      if (m_states.Count > 0 && m_states.Peek().Data.Equals(state.Data))
      {
        m_states.Pop();
      }
      m_states.Push(state);
    }

    public static bool operator !=(Storage left, Storage right) => !(left == right);

    public static bool operator ==(Storage left, Storage right)
    {
      // The casts to object stop this check from calling the overloaded == again, which would
      // recurse without end.
      if ((object)left == null) return (object)right == null;
      else return left.Equals(right);
    }

    public virtual bool Equals(IStorage other, StorageComparison comparisonType)
    {
      if (other == null) return false;

      switch (comparisonType)
      {
        case StorageComparison.Uri:
          return Uri.Equals(other.Uri);
        case StorageComparison.UriAndContents:
          // other.Load() may read from the other storage's backing store if its state is Init or
          // expired. The Data values are compared with ==.
          return Uri.Equals(other.Uri) && (LastState.Data == other.Load().Data);
      }
      // Any comparison type not handled above counts as unequal.
      return false;
    }

    public virtual bool Equals(IStorage other) => Equals(other, StorageComparison.Uri);

    public override bool Equals(object obj)
    {
      if (obj == null) return false;
      if (ReferenceEquals(this, obj)) return true;
      // An object that is not a Storage becomes null here, so Equals(IStorage) returns false.
      return Equals(obj as Storage);
    }

    /// <summary>
    /// Hashing on Uri alone matches the default Equals, which compares only Uri.
    /// </summary>
    public override int GetHashCode() => Uri.GetHashCode();
    #endregion

    #region IDisposable

    public void Dispose()
    {
      Dispose(true);
      GC.SuppressFinalize(this);
    }

    protected virtual void Dispose(bool disposing)
    {
      if (disposing)
      {
        // The fields are set directly, so OnEventsDisabled and OnEventFilterChanged are not called
        // during disposal.
        m_events = false;
        m_eventsfilter = StorageEventFilter.Uri;
      }
    }
    #endregion

    #region Supporting structures

    /// <summary>
    /// Backed by a linked list whose last node is the top of the stack and whose first node is the
    /// oldest entry.
    /// </summary>
    protected class LimitedStack<T> : IEnumerable<T>
    {
      public int Count => m_items.Count;

      public uint Capacity { get; set; }

      protected readonly LinkedList<T> m_items = new LinkedList<T>();

      public LimitedStack(uint capacity) => Capacity = capacity;

      public void Push(T item)
      {
        // When full, the oldest item is removed before the new one is added. With capacity 10, the
        // eleventh push evicts the first item.
        if (m_items.Count == Capacity)
        {
          m_items.RemoveFirst();
          m_items.AddLast(item);
        }
        else
        {
          m_items.AddLast(new LinkedListNode<T>(item));
        }
      }

      public T Peek()
      {
        // Peek and Pop return default on an empty stack, which is why RegisterState checks Count
        // before calling Peek.
        if (m_items.Count == 0) return default;
        return m_items.Last.Value;
      }

      public T Pop()
      {
        if (m_items.Count == 0) return default;
        var nodeToPop = m_items.Last;
        m_items.RemoveLast();
        if (nodeToPop != null) return nodeToPop.Value;
        return default;
      }

      System.Collections.IEnumerator System.Collections.IEnumerable.GetEnumerator() => GetEnumerator();

      /// <summary>
      /// Enumerates from oldest to newest, in list order.
      /// </summary>
      public IEnumerator<T> GetEnumerator() => m_items.GetEnumerator();
    }
    #endregion

  }
}
