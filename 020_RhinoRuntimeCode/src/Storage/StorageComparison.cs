namespace Rhino.Runtime.Code.Storage
{
  /// <summary>
  /// How two storages compare: by uri alone or by uri and what they hold.
  /// </summary>
  public enum StorageComparison
  {
    Uri,
    UriAndContents,
  }
}
