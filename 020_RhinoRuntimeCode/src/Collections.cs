using System;
using System.Collections;
using System.Collections.Generic;
using System.Linq;
using System.Threading;

namespace Rhino.Runtime.Code
{
    /// <summary>
    /// Represents a changed event in a <see cref="ConcurrentCollection{TItem}"/>.
    /// </summary>
    public class CollectionChangedEventArgs : EventArgs
    {
        /// <summary>
        /// Initializes a new instance of the <see cref="CollectionChangedEventArgs"/> class.
        /// </summary>
        /// <param name="action">Action that was performed</param>
        public CollectionChangedEventArgs(CollectionChangedAction action) { }
    }

    /// <summary>
    /// Represents an add event in a <see cref="ConcurrentCollection{TItem}"/>.
    /// </summary>
    /// <typeparam name="TItem">Type of item that was added</typeparam>
    public class CollectionAddEventArgs<TItem> : CollectionChangedEventArgs
    {
        /// <summary>
        /// Gets the added item.
        /// </summary>
        public TItem Added { get; }

        /// <summary>
        /// Initializes a new instance of the <see cref="CollectionAddEventArgs{TItem}"/> class.
        /// </summary>
        public CollectionAddEventArgs(TItem item) : base(CollectionChangedAction.Add)
        {
            Added = item;
        }
    }

    /// <summary>
    /// Represents a remove event in a <see cref="ConcurrentCollection{TItem}"/>.
    /// </summary>
    /// <typeparam name="TItem">Type of item that was removed</typeparam>
    public class CollectionRemoveEventArgs<TItem> : CollectionChangedEventArgs
    {
        /// <summary>
        /// Gets the removed item.
        /// </summary>
        public TItem Removed { get; }

        /// <summary>
        /// Initializes a new instance of the <see cref="CollectionRemoveEventArgs{TItem}"/> class.
        /// </summary>
        public CollectionRemoveEventArgs(TItem item) : base(CollectionChangedAction.Remove)
        {
            Removed = item;
        }
    }

    /// <summary>
    /// Represents a replace event in a <see cref="ConcurrentCollection{TItem}"/>.
    /// </summary>
    /// <typeparam name="TItem">Type of item that was replaced</typeparam>
    public class CollectionReplaceEventArgs<TItem> : CollectionChangedEventArgs
    {
        /// <summary>
        /// Gets the previous value.
        /// </summary>
        public TItem Previous { get; }

        /// <summary>
        /// Gets the new value.
        /// </summary>
        public TItem New { get; }

        /// <summary>
        /// Initialized a new instance of the <see cref="CollectionReplaceEventArgs{TItem}"/>
        /// </summary>
        public CollectionReplaceEventArgs(TItem prevItem, TItem newItem) : base(CollectionChangedAction.Replace)
        {
            Previous = prevItem;
            New = newItem;
        }
    }

    /// <summary>
    /// Represents a thread-safe <see cref="HashSet{TItem}"/> to store and manage unique items.
    /// </summary>
    /// <typeparam name="TItem">Type of item in the collection</typeparam>
    public class ConcurrentCollection<TItem> : ICollection<TItem>
    {
        /// <summary>
        /// Occurs when collection changes.
        /// </summary>
        public event CollectionChangedEventHandler CollectionChanged;

        /// <summary>
        /// Gets or sets whether this collection should raise events.
        /// </summary>
        public bool Events { get; set; } = true;

        /// <summary>
        /// Gets the lock object used to synchronize access to the internal collection.
        /// </summary>
        protected readonly ReaderWriterLockSlim m_lock = new ReaderWriterLockSlim(LockRecursionPolicy.SupportsRecursion);

        /// <summary>
        /// Gets the internal collection of items which is thread-safe.
        /// </summary>
        protected readonly HashSet<TItem> m_items = new HashSet<TItem>();

        /// <summary>
        /// Initializes a new instance of the <see cref="ConcurrentCollection{TItem}"/> class.
        /// </summary>
        public ConcurrentCollection() { }

        /// <summary>
        /// Initializes a new instance of the <see cref="ConcurrentCollection{TItem}"/> class.
        /// </summary>
        public ConcurrentCollection(IEnumerable<TItem> items)
        {
            // The hash set removes duplicates by default equality before the hooks run.
            // OnItemAdded runs once per unique item, and no CollectionChanged event is raised
            // during construction. Being virtual, the hook runs before any derived constructor
            // body.
            m_items = new HashSet<TItem>(items);
            foreach (TItem item in m_items)
            {
                OnItemAdded(item);
            }
        }

        /// <inheritdoc/>
        public bool IsReadOnly => false;

        /// <inheritdoc/>
        public int Count
        {
            get
            {
                m_lock.EnterReadLock();
                try
                {
                    return m_items.Count;
                }
                finally
                {
                    // Checking that the lock is held keeps the finally block from throwing when
                    // the lock was never entered.
                    if (m_lock.IsReadLockHeld)
                    {
                        m_lock.ExitReadLock();
                    }
                }
            }
        }

        /// <inheritdoc/>
        public bool Contains(TItem item)
        {
            m_lock.EnterReadLock();
            try
            {
                return m_items.Contains(item);
            }
            finally
            {
                if (m_lock.IsReadLockHeld)
                {
                    m_lock.ExitReadLock();
                }
            }
        }

        /// <summary>
        /// Adds an item
        /// </summary>
        public virtual void Add(TItem item)
        {
            m_lock.EnterWriteLock();
            try
            {
                m_items.Add(item);
            }
            finally
            {
                if (m_lock.IsWriteLockHeld)
                {
                    m_lock.ExitWriteLock();
                }
            }

            // The hook and the event run after the write lock is released, so handlers can read
            // the collection. Both also run when the item was already present and the set did not
            // change.
            OnItemAdded(item);

            if (Events)
            {
                CollectionChanged?.Invoke(this, new CollectionAddEventArgs<TItem>(item));
            }
        }

        /// <summary>
        /// Called after an item is added
        /// </summary>
        protected virtual void OnItemAdded(TItem item)
        {

        }

        /// <summary>
        /// Removes an item
        /// </summary>
        public virtual bool Remove(TItem item)
        {
            bool removed;
            m_lock.EnterWriteLock();
            try
            {
                removed = m_items.Remove(item);
            }
            finally
            {
                if (m_lock.IsWriteLockHeld)
                {
                    m_lock.ExitWriteLock();
                }
            }

            if (!removed)
            {
                return false;
            }

            OnItemRemoved(item);

            if (Events)
            {
                CollectionChanged?.Invoke(this, new CollectionRemoveEventArgs<TItem>(item));
            }
            // Returns true only when the item was present, and the hook and event fire only in
            // that case.
            return true;
        }

        /// <summary>
        /// Called after an item is removed
        /// </summary>
        /// <param name="item"></param>
        protected virtual void OnItemRemoved(TItem item)
        {

        }

        /// <summary>
        /// Replaces an item.
        /// </summary>
        public virtual bool Replace(TItem item, TItem newItem)
        {
            m_lock.EnterWriteLock();
            try
            {
                // Remove and add happen under one lock, so readers never see the set without
                // either item. If newItem is already present, the count drops by one: replacing a
                // with b in {a, b} leaves {b}.
                m_items.Remove(item);
                m_items.Add(newItem);
            }
            finally
            {
                if (m_lock.IsWriteLockHeld)
                {
                    m_lock.ExitWriteLock();
                }
            }

            OnItemReplaced(item, newItem);

            if (Events)
            {
                CollectionChanged?.Invoke(this, new CollectionReplaceEventArgs<TItem>(item, newItem));
            }
            return true;
        }

        /// <summary>
        /// Called after an item is replaced.
        /// </summary>
        protected virtual void OnItemReplaced(TItem item, TItem newItem)
        {

        }

        /// <summary>
        /// Accepts and applies the given set of ordered items
        /// </summary>
        /// <param name="items"></param>
        public virtual void Set(IEnumerable<TItem> items)
        {
            m_lock.EnterWriteLock();
            try
            {
                // Removal hooks run under the write lock and before Clear, so they still see the
                // old contents.
                foreach (TItem item in m_items)
                {
                    OnItemRemoved(item);
                }
                m_items.Clear();
                // The items sequence is enumerated twice, so it must give the same elements both
                // times.
                foreach (var item in items)
                {
                    m_items.Add(item);
                }
                // Added hooks run once per element of the input, including duplicates the set has
                // dropped.
                foreach (var item in items)
                {
                    OnItemAdded(item);
                }
            }
            finally
            {
                if (m_lock.IsWriteLockHeld)
                {
                    m_lock.ExitWriteLock();
                }
            }

            OnItemsSet();

            if (Events)
            {
                CollectionChanged?.Invoke(this, new CollectionChangedEventArgs(CollectionChangedAction.Set));
            }
        }

        /// <summary>
        /// Called after items are set.
        /// </summary>
        protected virtual void OnItemsSet()
        {

        }

        /// <inheritdoc/>
        public virtual void Clear()
        {
            m_lock.EnterWriteLock();
            try
            {
                // Removal hooks run under the write lock, before the items are cleared.
                foreach (TItem item in m_items)
                {
                    OnItemRemoved(item);
                }
                m_items.Clear();
            }
            finally
            {
                if (m_lock.IsWriteLockHeld)
                {
                    m_lock.ExitWriteLock();
                }
            }

            OnItemsCleared();

            if (Events)
            {
                CollectionChanged?.Invoke(this, new CollectionChangedEventArgs(CollectionChangedAction.Reset));
            }
        }

        /// <summary>
        /// Called after items are cleared.
        /// </summary>
        protected virtual void OnItemsCleared()
        {

        }

        /// <inheritdoc/>
        public void CopyTo(TItem[] array, int arrayIndex)
        {
            // Copying takes the write lock even though it does not change the set.
            m_lock.EnterWriteLock();
            try
            {
                m_items.CopyTo(array, arrayIndex);
            }
            finally
            {
                if (m_lock.IsWriteLockHeld)
                {
                    m_lock.ExitWriteLock();
                }
            }
        }

        /// <inheritdoc/>
        IEnumerator IEnumerable.GetEnumerator()
        {
            return GetEnumerator();
        }

        /// <summary>
        /// Returns an enumerator that iterates through the collection of items.
        /// </summary>
        public IEnumerator<TItem> GetEnumerator()
        {
            // Enumeration walks an array copy, so the collection can change during a foreach
            // without invalidating the enumerator.
            foreach (var item in GetSnapshot())
            {
                yield return item;
            }
        }

        /// <summary>
        /// Raises an update event for the items in the collection.
        /// </summary>
        protected void OnCollectionItemsUpdated()
        {
            if (Events)
            {
                CollectionChanged?.Invoke(this, new CollectionChangedEventArgs(CollectionChangedAction.Update));
            }
        }

        private TItem[] GetSnapshot()
        {
            // The snapshot is taken under the write lock, so no writer can interleave with the
            // copy.
            m_lock.EnterWriteLock();
            try
            {
                return m_items.ToArray();
            }
            finally
            {
                if (m_lock.IsWriteLockHeld)
                {
                    m_lock.ExitWriteLock();
                }
            }
        }

        #region IDisposable Support

        /// <summary>
        /// Releases the unmanaged resources used by the <see cref="ConcurrentCollection{TItem}"/> and optionally releases the managed resources.
        /// </summary>
        /// <param name="disposing">Whether resources should be disposed</param>
        protected virtual void Dispose(bool disposing)
        {
            if (disposing)
            {
                // After disposal the lock is gone, so any later member that enters it fails.
                m_lock?.Dispose();
            }
        }

        /// <summary>
        /// Releases the unmanaged resources.
        /// </summary>
        public void Dispose()
        {
            Dispose(true);
            GC.SuppressFinalize(this);
        }

        /// <summary>
        /// Represents a destructor for object disposal.
        /// </summary>
        ~ConcurrentCollection()
        {
            Dispose(false);
        }
        #endregion
    }

    internal static class InternalExtensions
    {
        /// <summary>
        /// This option passes when it has no state, or when it's state matches another's state
        /// </summary>
        /// <param name="option"></param>
        /// <param name="other"></param>
        /// <returns></returns>
        public static bool Passes(this bool? option, bool? other)
        {
            // A null option accepts anything. A set option fails against a null other and
            // otherwise needs equality: true passes true, true fails false, true fails null.
            if (!option.HasValue) return true;
            else if (!other.HasValue) return false;
            else return option.Value == other.Value;
        }
    }
}
