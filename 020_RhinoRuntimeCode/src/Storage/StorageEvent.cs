namespace Rhino.Runtime.Code.Storage
{
  /// <summary>
  /// What produced a storage state.
  /// </summary>
  public enum StorageEvent
  {
    Init,
    Load,
    Reload,
    Store,
  }
}
