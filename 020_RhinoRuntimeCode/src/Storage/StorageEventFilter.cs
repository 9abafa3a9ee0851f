namespace Rhino.Runtime.Code.Storage
{
  /// <summary>
  /// Which changes a storage or a watcher reports: none, those of the item itself (its uri), or
  /// those of its contents too.
  /// </summary>
  public enum StorageEventFilter
  {
    None = 0,
    Uri = 1,
    Contents = 2,
    All = 3,

    // Names the directory watchers of libraries use.
    Narrow = Uri,
    Broad = Contents,
    LibraryFilter = Uri,
    ContentsFilter = Contents,
  }
}
