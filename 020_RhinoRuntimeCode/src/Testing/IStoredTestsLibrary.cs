using Rhino.Runtime.Code.Storage;

namespace Rhino.Runtime.Code.Testing
{
  /// <summary>
  /// A library of the test scripts found in a storage library, grouped by folder.
  /// </summary>
  public interface IStoredTestsLibrary : IStorageSiteLibrary
  {
    StoredTestsFinder Finder { get; }
  }
}
