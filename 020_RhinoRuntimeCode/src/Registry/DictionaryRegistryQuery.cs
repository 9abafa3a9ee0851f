using System;
using System.Linq;
using System.Collections.Generic;

namespace Rhino.Runtime.Code.Registry
{
    /// <summary>
    /// Abstract base for read-only <see cref="IRegistry{TItem}"/> implementations
    /// </summary>
    /// <typeparam name="TItem">Item type stored in <see cref="IRegistry{TItem}"/></typeparam>
    /// <typeparam name="TItemId">Type used for unique <typeparamref name="TItem"/> identification</typeparam>
    /// <typeparam name="TItemSpec">Item spec used to query <typeparamref name="TItem"/> by specifications</typeparam>
    /// <typeparam name="TRegistryQuery">
    /// Type of <see cref="IRegistryQuery{TItem, TItemSpec}"/> produced from this registry
    /// </typeparam>
    public abstract class DictionaryRegistryQuery<TItem, TItemId, TItemSpec, TRegistryQuery>
        : IRegistryQuery<TItem, TItemSpec, TRegistryQuery>
        where TItemId : TItemSpec
        where TItemSpec : RegistrySpec
        where TRegistryQuery : IRegistryQuery<TItem, TItemSpec, TRegistryQuery>
    {
        /// <summary>
        /// The internal registry; derived queries may replace it with a filtered copy
        /// </summary>
        protected IDictionary<TItemId, TItem> m_registry;

        /// <summary>
        /// Event called when an item is registered
        /// </summary>
        public event ItemRegistered<TItem> Registered;

        /// <summary>
        /// Default constructor
        /// </summary>
        protected DictionaryRegistryQuery()
        {
            // Keys are compared with TItemId's Equals and GetHashCode. RegistrySpec's versions of
            // these go through Taxon, which ignores case.
            m_registry = new Dictionary<TItemId, TItem>();
        }

        /// <summary>
        /// Copy constructor
        /// </summary>
        protected DictionaryRegistryQuery(IDictionary<TItemId, TItem> registry)
        {
            // The copy holds the same entries in a separate dictionary, so registering into either
            // one later leaves the other unchanged. It uses the default comparer for TItemId, not
            // the source's comparer.
            m_registry = new Dictionary<TItemId, TItem>(registry);
        }

        /// <summary>
        /// Creates new typed registry filtered by type
        /// </summary>
        /// <typeparam name="T">Filter type</typeparam>
        /// <returns>Filtered registry</returns>
        public abstract TRegistryQuery OfType<T>();

        /// <summary>
        /// Creates new typed registry filtered by <see cref="TItemSpec"/>
        /// </summary>
        /// <param name="query"><see cref="RegistrySpec"/> that items will be tested against</param>
        /// <returns>Filtered registry</returns>
        public abstract TRegistryQuery WherePasses(TItemSpec query);

        /// <summary>
        /// Creates new typed registry filtered by predicate
        /// </summary>
        /// <param name="predicate"><see cref="TItem"/> will be tested against</param>
        /// <returns>Filtered registry</returns>
        public abstract TRegistryQuery WherePasses(Func<TItem, bool> predicate);

        /// <summary>
        /// Gets item with identifier <typeparamref name="TItemId"/>
        /// </summary>
        /// <param name="id">Identifier</param>
        /// <returns>
        /// The target item if found, otherwise <c>null</c> for classes and 
        /// default(<typeparamref name="TItem"/>) for structs
        /// </returns>
        public virtual TItem OfIdentity(TItemId id)
        {
            // A null id is rejected here, so the exception names "id" rather than coming from the
            // dictionary lookup.
            if (id == null) { throw new ArgumentNullException(nameof(id)); }

            if (m_registry.TryGetValue(id, out TItem target))
            {
                return target;
            }

            // A missing id is not an error, so callers must test the result against default.
            return default(TItem);
        }

        /// <inheritdoc/>
        public int Count => m_registry.Keys.Count;

        /// <inheritdoc/>
        public bool Contains(TItem target)
        {
            // This is a linear scan over the values using the item type's default equality.
            return m_registry.Values.Contains(target);
        }

        /// <inheritdoc/>
        public bool Contains(TItemId targetId)
        {
            return m_registry.Keys.Contains(targetId);
        }

        /// <inheritdoc/>
        public bool Contains<TTargetType>() where TTargetType : TItem
        {
            // Returns true as soon as one stored value is a TTargetType; an empty registry gives
            // false.
            return m_registry.Values.OfType<TTargetType>().Any();
        }

        /// <inheritdoc/>
        public virtual IEnumerable<TItem> Query()
        {
            // This is a live view over the dictionary's values, not a snapshot. Registering while
            // it is being enumerated throws InvalidOperationException.
            return m_registry.Values.AsEnumerable();
        }

        /// <summary>
        /// Helper method to invoke <see cref="Registered"/>
        /// </summary>
        protected virtual void OnRegistered(TItem item) { Registered?.Invoke(item); }

        /// <inheritdoc/>
        System.Collections.IEnumerator System.Collections.IEnumerable.GetEnumerator()
        {
            return GetEnumerator();
        }

        /// <inheritdoc/>
        public virtual IEnumerator<TItem> GetEnumerator()
        {
            return m_registry.Values.GetEnumerator();
        }
    }
}
