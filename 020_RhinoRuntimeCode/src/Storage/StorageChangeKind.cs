/*
 * Kinds of storage change: read-only toggled, changed, renamed, deleted or created.
 */
namespace Rhino.Runtime.Code.Storage
{
    public enum StorageChangeKind
    {
        ReadOnlyChanged,
        Changed,
        Renamed,
        Deleted,
        Created,
    }
}
