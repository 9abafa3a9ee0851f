/*
 * A mutable typed library whose TShelf must shelve its own path and code types.
 */
namespace Rhino.Runtime.Code.Storage
{
  public interface IStorageSiteLibraryMutable<TShelf, TPath, TCode> :
      IStorageSiteLibraryMutable<TPath, TCode>
      where TShelf : ILibraryShelf<TPath, TCode>
      where TPath : class, ILibraryPath
      where TCode : class, ICode
  {
  }
}
