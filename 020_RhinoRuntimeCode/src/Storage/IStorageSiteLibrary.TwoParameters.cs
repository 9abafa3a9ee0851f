/*
 * Adds typed paths to the storage site library, with a hidden check for TPath paths.
 */
namespace Rhino.Runtime.Code.Storage;

public interface IStorageSiteLibrary<TPath, TCode> :
    IStorageSiteLibrary<TCode>,
    ILibrary<TPath, TCode>
    where TPath : class, ILibraryPath
    where TCode : class, ICode
{
    bool IsHidden(TPath path);
}
