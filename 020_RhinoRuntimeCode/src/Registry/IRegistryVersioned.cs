/*
 * Registry over RegistryVersionedSpec specs that adds QueryLatest, either across all items or for
 * those matching a given spec.
 */
using System.Collections;
using System.Collections.Generic;

namespace Rhino.Runtime.Code.Registry
{
    public interface IRegistryVersioned<TItem, TItemId, TItemSpec> : IRegistry<TItem, TItemId, TItemSpec>, IEnumerable<TItem>
        where TItemId : TItemSpec
        where TItemSpec : RegistryVersionedSpec
    {
        TItem QueryLatest();

        TItem QueryLatest(TItemSpec spec);
    }
}
