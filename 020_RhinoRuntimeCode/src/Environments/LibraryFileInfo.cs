/*
 * Package info for a file at a path, where IsLibrary records whether
 * EnvironExtensions.IsLibraryFile accepts that path. Every constructor sets the flag from the path
 * after the base constructor has stored id, title, optional version and description.
 */
namespace Rhino.Runtime.Code.Environments
{
  public class LibraryFileInfo : PackageByPathInfo
  {
    public bool IsLibrary { get; protected set; }

    public LibraryFileInfo(string id, string title, string path)
      : base(id, title, path)
    {
      IsLibrary = EnvironExtensions.IsLibraryFile(path);
    }

    public LibraryFileInfo(string id, PackageVersion version, string title, string path)
      : base(id, version, title, path)
    {
      IsLibrary = EnvironExtensions.IsLibraryFile(path);
    }

    public LibraryFileInfo(string id, string title, string description, string path)
      : base(id, title, description, path)
    {
      IsLibrary = EnvironExtensions.IsLibraryFile(path);
    }

    public LibraryFileInfo(string id, PackageVersion version, string title, string description, string path)
      : base(id, version, title, description, path)
    {
      IsLibrary = EnvironExtensions.IsLibraryFile(path);
    }
  }
}
