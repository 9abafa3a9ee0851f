namespace Rhino.Runtime.Code.Storage
{
  /// <summary>
  /// A stored library whose site takes changes.
  /// </summary>
  public interface IStorageSiteMutableLibrary : IStorageSiteLibrary, IStoredLibrary
  {
  }
}
