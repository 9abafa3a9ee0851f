using System;
using System.Collections.Generic;

namespace Rhino.Runtime.Code.Registry
{
    /// <summary>
    /// Abstract base for read-only <see cref="IRegistryVersioned{TItem}"/> implementations
    /// </summary>
    /// <typeparam name="TItem">Item type stored in <see cref="IRegistryVersioned{TItem}"/></typeparam>
    /// <typeparam name="TItemId">Type used for unique <typeparamref name="TItem"/> identification</typeparam>
    /// <typeparam name="TItemSpec">Item spec used to query <typeparamref name="TItem"/> by specifications</typeparam>
    /// <typeparam name="TRegistryQuery">
    /// Type of <see cref="IRegistryVersionedQuery{TItem, TItemSpec}"/> produced from this registry
    /// </typeparam>
    public abstract class DictionaryRegistryVersionedQuery<TItem, TItemId, TItemSpec, TRegistryQuery>
        : DictionaryRegistryQuery<TItem, TItemId, TItemSpec, TRegistryQuery>
        , IRegistryVersionedQuery<TItem, TItemSpec, TRegistryQuery>
        where TItemId : TItemSpec
        where TItemSpec : RegistryVersionedSpec
        where TRegistryQuery : IRegistryVersionedQuery<TItem, TItemSpec, TRegistryQuery>
    {
        /// <summary>
        /// Default constructor
        /// </summary>
        protected DictionaryRegistryVersionedQuery() : base() { }

        /// <summary>
        /// Copy constructor
        /// </summary>
        protected DictionaryRegistryVersionedQuery(IDictionary<TItemId, TItem> registry) : base(registry) { }

        /// <summary>
        /// Query the highest version of T by calculating the <see cref="Version"/>
        /// using the <see cref="IComparable"/> of each item
        /// </summary>
        /// <returns>
        /// The highest versioned item if found, otherwise <c>null</c> for classes and 
        /// default(<typeparamref name="TItem"/>) for structs
        /// </returns>
        public virtual TItem QueryLatest()
        {
            // Any version compares at or above 0.0, so the first key always replaces this start
            // value. Because the test is >=, the last key enumerated wins among equal versions.
            Version version = new Version();
            TItemId latestId = default(TItemId);
            foreach (TItemId testId in m_registry.Keys)
            {
                Version testVersion = testId.Version.ToVersion();
                if (testVersion >= version)
                {
                    version = testVersion;
                    latestId = testId;
                }
            }

            // With an empty registry latestId keeps its default, so no lookup happens and
            // default(TItem) is returned.
            if (latestId == null)
            {
                return default(TItem);
            }

            return m_registry[latestId];
        }

        /// <summary>
        /// Query the highest version of T that passes the specification using the <see cref="IComparable"/> of each item
        /// </summary>
        /// <param name="spec">The specification to apply with the filter</param>
        /// <returns>
        /// The highest versioned item that passes the specification
        /// </returns>
        public virtual TItem QueryLatest(TItemSpec spec)
        {
            // Filtering happens first, so the latest is picked only among items that match spec.
            // An empty filter result gives default(TItem).
            return this.WherePasses(spec).QueryLatest();
        }
    }
}
