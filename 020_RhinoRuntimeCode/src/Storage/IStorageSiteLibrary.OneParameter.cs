/*
 * Typed storage site library that adds a hidden check for TCode codes.
 */
namespace Rhino.Runtime.Code.Storage;

public interface IStorageSiteLibrary<TCode> :
    IStorageSiteLibrary,
    ILibrary<TCode>
    where TCode : class, ICode
{
    bool IsHidden(TCode code);
}
