/*
 * Filter type with no state or members beyond its parameterless constructor.
 */
using Rhino.Runtime.Code.Serialization;

namespace Rhino.Runtime.Code.Storage
{
  public sealed class StorageEntryFastLibraryFilter : ILibraryFilter
  {
    public StorageEntryFastLibraryFilter()
    { }
  }
}
