/*
 * Converts a storage state to StorageData and restores it back.
 */
namespace Rhino.Runtime.Code.Storage
{
    public abstract class StorageSerializer
    {
        public abstract StorageData Serialize(StorageState currentState);
        public abstract void Deserialize(StorageState currentState);
    }
}
