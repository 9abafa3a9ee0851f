/*
 * Callback signature for collection change notifications, passing sender and arguments.
 */
namespace Rhino.Runtime.Code
{
	public delegate void CollectionChangedEventHandler(object sender, CollectionChangedEventArgs args);
}
