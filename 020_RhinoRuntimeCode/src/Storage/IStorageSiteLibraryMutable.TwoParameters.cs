/*
 * A mutable site library with typed paths, layered on the one-code-type mutable form.
 */
namespace Rhino.Runtime.Code.Storage
{
  public interface IStorageSiteLibraryMutable<TPath, TCode> :
      IStorageSiteLibraryMutable<TCode>,
      IStorageSiteLibrary<TPath, TCode>
      where TPath : class, ILibraryPath
      where TCode : class, ICode
  {
  }
}
