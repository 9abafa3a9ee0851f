using System.Collections.Generic;

namespace Rhino.Runtime.Code.Registry
{
    /// <summary>
    /// This is an base implementation of <see cref="IRegistryVersioned{TItem}"/>
    /// for simple registries. The internal mechanism to store items is a
    /// <see cref="Dictionary{TKey,TValue}"/> with the id being the
    /// <typeparamref name="TItem"/> family, implementation and version.
    /// </summary>
    /// <typeparam name="TItem">Item type stored in <see cref="IRegistryVersioned{TItem}"/></typeparam>
    /// <typeparam name="TItemId">Type used for unique <typeparamref name="TItem"/> identification</typeparam>
    /// <typeparam name="TItemSpec">Item spec used to query <typeparamref name="TItem"/> by specifications</typeparam>
    /// <typeparam name="TRegistryQuery">
    /// Type of <see cref="IRegistryVersionedQuery{TItem, TItemSpec}"/> produced from this registry
    /// </typeparam>
    public abstract class SimpleRegistryVersioned<TItem, TItemId, TItemSpec, TRegistryQuery>
      : DictionaryRegistryVersioned<TItem, TItemId, TItemSpec, TRegistryQuery>
      where TItemId : TItemSpec
      where TItemSpec : RegistryVersionedSpec
      where TRegistryQuery : IRegistryVersionedQuery<TItem, TItemSpec, TRegistryQuery>
    {
        /// <summary>
        /// Adds a <typeparamref name="TItem"/> to the registry. Throws if <typeparamref name="TItem"/>
        /// with the same id has already been added.
        /// </summary>
        /// <param name="target">Items to register</param>
        /// <exception cref="AlreadyRegisteredException"></exception>
        public abstract void Register(TItem target);

        /// <summary>
        /// Default constructor
        /// </summary>
        protected SimpleRegistryVersioned() : base() { }

        /// <summary>
        /// Copy constructor
        /// </summary>
        protected SimpleRegistryVersioned(IDictionary<TItemId, TItem> registry) : base(registry) { }

        /// <summary>
        /// Try to add a <typeparamref name="TItem"/> to the registry
        /// </summary>
        /// <param name="target">Instance to register</param>
        /// <returns><c>true</c> if it was added, otherwise <c>false</c></returns>
        public bool TryRegister(TItem target)
        {
            // Only AlreadyRegisteredException turns into false. Any other exception thrown by
            // Register, such as one from a bad item, reaches the caller unchanged.
            try
            {
                Register(target);
                return true;
            }
            catch (AlreadyRegisteredException)
            {
                // A duplicate id leaves the registry as it was and reports the failure through the
                // return value.
                return false;
            }
        }
    }
}
