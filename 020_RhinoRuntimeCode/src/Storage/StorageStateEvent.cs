/*
 * Kinds of storage state change: load, store or general change.
 */
namespace Rhino.Runtime.Code.Storage
{
	public enum StorageStateEvent
	{
		Load,
		Store,
		Change,
	}
}
