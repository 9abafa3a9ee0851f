using System.Collections.Generic;

namespace Rhino.Runtime.Code.Registry
{
    /// <summary>
    /// Provides a basic versioned registry using the dictionary as a backend, which can be traversed using queries.
    /// </summary>
    /// <typeparam name="TItem">
    /// Specifies what kind of items this registry will store.
    /// </typeparam>
    /// <typeparam name="TItemId">
    /// Specifies an identifier it will use to treat XYZ version as a whole. This is typically just the name of a
    /// package or something similar. This type must conform to TItemSpec, since only then will it be possible to
    /// view only distinctly named versions of items.
    /// </typeparam>
    /// <typeparam name="TItemSpec">
    /// Specifies the query type for getting items. Should always just be the same as TItemId.
    /// </typeparam>
    /// <typeparam name="TRegistryQuery">
    /// Specifies the type of query returned some of the query methods for this registry. Should always be the same
    /// as the type of this class.
    /// </typeparam>
    public abstract class DictionaryRegistryVersioned<TItem, TItemId, TItemSpec, TRegistryQuery>
        : DictionaryRegistryVersionedQuery<TItem, TItemId, TItemSpec, TRegistryQuery>
        where TItemId : TItemSpec
		where TItemSpec : RegistryVersionedSpec
        where TRegistryQuery : IRegistryVersionedQuery<TItem, TItemSpec, TRegistryQuery>
    {
        /// <summary>
        /// Specifies that this registry view is the root view.
        /// </summary>
        protected readonly bool m_isRoot;

        /// <summary>
        /// Initializes a new instance of the DictionaryRegistryVersioned class.
        /// </summary>
        protected DictionaryRegistryVersioned()
        {
            // The parameterless constructor relies on the base type's parameterless constructor to
            // set up the backing dictionary, and marks this instance as the root view. m_isRoot is
            // readonly, so it is set only in the constructors.
            m_isRoot = true;
        }

        /// <summary>
        /// Initializes a new instance of the DictionaryRegistryVersioned class, which will view a given registry.
        /// </summary>
        /// <param name="registry">
        /// The registry that this registry will be viewing.
        /// </param>
        protected DictionaryRegistryVersioned
        (
            IDictionary<TItemId, TItem> registry
        )
            : base(registry)
        {
            // This instance is built over a dictionary supplied by the caller, so it is marked as
            // a view rather than the root. Which one it is is fixed at construction and does not
            // change later.
            m_isRoot = false;
        }
    }
}
