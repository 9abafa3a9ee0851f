namespace Rhino.Runtime.Code.Storage
{
  /// <summary>
  /// A library of a storage site that codes can be added to, moved in and removed from.
  /// </summary>
  public interface IStorageSiteLibraryMutable : IStorageSiteLibrary, IStoredLibrary
  {
  }
}
