/*
 * A mutable site library typed to one code type, adding no members.
 */
namespace Rhino.Runtime.Code.Storage
{
  public interface IStorageSiteLibraryMutable<TCode> :
      IStorageSiteLibraryMutable,
      IStorageSiteLibrary<TCode>
      where TCode : class, ICode
  {
  }
}
