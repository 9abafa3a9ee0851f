namespace Rhino.Runtime.Code.Storage;

/// <summary>
/// A storage site library that keeps its codes on shelves of the given type.
/// </summary>
public interface IStorageSiteLibrary<TShelf, TPath, TCode> :
    IStorageSiteLibrary<TPath, TCode>
    where TShelf : ILibraryShelf<TPath, TCode>
    where TPath : class, ILibraryPath
    where TCode : class, ICode
{
}
