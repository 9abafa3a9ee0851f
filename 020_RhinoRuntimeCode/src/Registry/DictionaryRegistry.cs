using System.Collections.Generic;

namespace Rhino.Runtime.Code.Registry
{
    /// <summary>
    /// Abstract base for <see cref="IRegistry{TItem}"/> implementations
    /// </summary>
    /// <typeparam name="TItem">Item type stored in <see cref="IRegistry{TItem}"/></typeparam>
    /// <typeparam name="TItemId">Type used for unique <typeparamref name="TItem"/> identification</typeparam>
    /// <typeparam name="TItemSpec">Item spec used to query <typeparamref name="TItem"/> by specifications</typeparam>
    /// <typeparam name="TRegistryQuery">
    /// Type of <see cref="IRegistryQuery{TItem, TItemSpec}"/> produced from this registry
    /// </typeparam>
    public abstract class DictionaryRegistry<TItem, TItemId, TItemSpec, TRegistryQuery>
        : DictionaryRegistryQuery<TItem, TItemId, TItemSpec, TRegistryQuery>
        , IRegistry<TItem, TItemId, TItemSpec, TRegistryQuery>
        where TItemId : TItemSpec
        where TItemSpec : RegistrySpec
        where TRegistryQuery : IRegistryQuery<TItem, TItemSpec, TRegistryQuery>
    {
        /// <summary>
        /// Access to internal isRoot parameter
        /// </summary>
        protected readonly bool m_isRoot;

        /// <summary>
        /// Default constructor
        /// </summary>
        protected DictionaryRegistry() : base()
        {
            // Only a registry built from scratch is marked as a root.
            m_isRoot = true;
        }

        /// <summary>
        /// Copy constructor
        /// </summary>
        protected DictionaryRegistry(IDictionary<TItemId, TItem> registry) : base(registry)
        {
            // Any registry built from another dictionary, such as a filtered result, is marked
            // non-root.
            m_isRoot = false;
        }
    }
}
