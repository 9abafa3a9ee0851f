/*
 * Contract for an enumerable registry of items that raises Registered and can be narrowed by a
 * spec or by type, or searched by id. Each id type must itself be a spec type, so an id can be
 * used as a spec.
 */
using System.Collections;
using System.Collections.Generic;

namespace Rhino.Runtime.Code.Registry
{
    public interface IRegistry<TItem, TItemId, TItemSpec> : IEnumerable<TItem>
        where TItemId : TItemSpec
        where TItemSpec : RegistrySpec
    {
        event ItemRegisterd<TItem> Registered;

        IEnumerable<TItem> Query();

        IRegistry<TItem, TItemId, TItemSpec> WherePasses(TItemSpec spec);

        IRegistry<TItem, TItemId, TItemSpec> OfType<T>();

        TItem OfIdentity(TItemId id);
    }
}
