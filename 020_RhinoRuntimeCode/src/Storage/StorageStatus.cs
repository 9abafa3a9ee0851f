namespace Rhino.Runtime.Code.Storage
{
  /// <summary>
  /// How a stored item stands against its storage.
  /// </summary>
  public enum StorageStatus
  {
    NotStored,
    Current,
    Expired,
    Deleted,
    ReadOnly,
  }
}
