namespace Rhino.Runtime.Code.Registry;

/// <summary>
/// Called with each item as it is registered.
/// </summary>
public delegate void ItemRegistered<TItem>(TItem item);

/// <summary>
/// Item ids must also satisfy the spec type, so an id can be used wherever a spec is expected.
/// </summary>
public interface IRegistry<TItem, TItemId, TItemSpec, TRegistryQuery> :
    IRegistryQuery<TItem, TItemSpec, TRegistryQuery>
    where TItemId : TItemSpec
    where TItemSpec : RegistrySpec
    where TRegistryQuery : IRegistryQuery<TItem, TItemSpec, TRegistryQuery>
{
    /// <summary>
    /// Signals when an item has been registered.
    /// </summary>
    event ItemRegistered<TItem>? Registered;

    /// <summary>
    /// Tries to exactly match an item of the collection using
    /// its exact identity (identifier plus version) without the need to check for null.
    /// </summary>
    TItem? OfIdentity(TItemId id);
}
