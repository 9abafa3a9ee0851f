namespace Rhino.Runtime.Code
{
  /// <summary>
  /// A fast library that returns its own shelf type.
  /// </summary>
  public interface IFastLibrary<TShelf, TPath, TCode> : IFastLibrary<TPath, TCode>, ILibrary<TShelf, TPath, TCode>
    where TShelf : ILibraryShelf<TPath, TCode>
    where TPath : class, ILibraryPath
    where TCode : class, ICode
  {
  }
}
