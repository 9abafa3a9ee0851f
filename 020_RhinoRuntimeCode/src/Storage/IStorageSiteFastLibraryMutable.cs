/*
 * A fast-listing site library whose files and folders can also change.
 */
namespace Rhino.Runtime.Code.Storage
{
  public interface IStorageSiteFastLibraryMutable : IStorageSiteFastLibrary, IStorageSiteLibraryMutable
  {
  }
}
