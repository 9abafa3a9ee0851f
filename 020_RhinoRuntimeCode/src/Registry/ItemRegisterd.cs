/*
 * Declares a generic callback that takes one item and returns nothing.
 */
namespace Rhino.Runtime.Code.Registry;

public delegate void ItemRegisterd<TItem>(TItem item);
