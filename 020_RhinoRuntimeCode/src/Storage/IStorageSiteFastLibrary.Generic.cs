/*
 * Joins fast listing with typed paths and codes; TShelf must shelve those same two types.
 */
namespace Rhino.Runtime.Code.Storage
{
  public interface IStorageSiteFastLibrary<TShelf, TPath, TCode> :
      IStorageSiteFastLibrary,
      IStorageSiteLibrary<TPath, TCode>
      where TShelf : ILibraryShelf<TPath, TCode>
      where TPath : class, ILibraryPath
      where TCode : class, ICode
  {
  }
}
