namespace Rhino.Runtime.Code.Storage
{
  /// <summary>
  /// A library of a storage site that lists its contents without loading every code.
  /// </summary>
  public interface IStorageSiteFastLibrary : IStorageSiteLibrary, IFastLibrary
  {
  }
}
