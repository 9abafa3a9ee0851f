/*
 * A library filter type with no members of its own.
 */
namespace Rhino.Runtime.Code.Storage.Local;

public class StorageEntryFilter : ILibraryFilter
{
	public StorageEntryFilter()
	{
	}
}
