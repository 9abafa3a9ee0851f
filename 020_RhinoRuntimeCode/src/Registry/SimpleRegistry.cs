using System.Collections.Generic;

namespace Rhino.Runtime.Code.Registry
{
    /// <summary>
    /// This is an base implementation of <see cref="IRegistry{TItem}"/>
    /// for simple registries. The internal mechanism to store items is a
    /// <see cref="Dictionary{TKey,TValue}"/> keyed by <typeparamref name="TItemId"/>.
    /// </summary>
    /// <typeparam name="TItem">Item type stored in <see cref="IRegistry{TItem}"/></typeparam>
    /// <typeparam name="TItemId">Type used for unique <typeparamref name="TItem"/> identification</typeparam>
    /// <typeparam name="TItemSpec">Item spec used to query <typeparamref name="TItem"/> by specifications</typeparam>
    /// <typeparam name="TRegistry">
    /// Type of <see cref="IRegistry{TItem}"/> produced from this registry
    /// </typeparam>
    public abstract class SimpleRegistry<TItem, TItemId, TItemSpec, TRegistry>
      : DictionaryRegistry<TItem, TItemId, TItemSpec, TRegistry>
      where TItemId : TItemSpec
      where TItemSpec : RegistrySpec
      where TRegistry : IRegistry<TItem, TItemId, TItemSpec, TRegistry>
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
        protected SimpleRegistry() : base() { }

        /// <summary>
        /// Copy constructor
        /// </summary>
        protected SimpleRegistry(IDictionary<TItemId, TItem> registry) : base(registry) { }

        /// <summary>
        /// Try to add a <typeparamref name="TItem"/> to the registry
        /// </summary>
        /// <param name="target">Instance to register</param>
        /// <returns><c>true</c> if it was added, otherwise <c>false</c></returns>
        public bool TryRegister(TItem target)
        {
            // Only AlreadyRegisteredException turns into false. Any other exception thrown by
            // Register reaches the caller unchanged.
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
