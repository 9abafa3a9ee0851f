/*
 * A package spec that points at a file location. Each constructor normalizes the path with
 * ToNormPath, except the copy constructor, which reuses the source spec's stored values. The
 * normalized location is checked once to see whether it is a library.
 */
using System.IO;
using Rhino.Runtime.Code.Execution;
using Rhino.Runtime.Code.Storage;

namespace Rhino.Runtime.Code.Environments
{
  public sealed class LibraryFileSpec : PackageSpec
  {
    public string Location { get; }

    public bool IsLibrary { get; }

    /// <summary>
    /// The id is the file name with its extension, so "C:/libs/Foo.dll" gets the id "Foo.dll".
    /// </summary>
    public LibraryFileSpec(string path)
      : base(Path.GetFileName(path))
    {
      Location = path.ToNormPath();
      IsLibrary = EnvironExtensions.IsLibraryFile(Location);
    }

    public LibraryFileSpec(string id, string path)
      : base(id)
    {
      Location = path.ToNormPath();
      IsLibrary = EnvironExtensions.IsLibraryFile(Location);
    }

    public LibraryFileSpec(string id, string version, string path)
      : base(id, version)
    {
      Location = path.ToNormPath();
      IsLibrary = EnvironExtensions.IsLibraryFile(Location);
    }

    public LibraryFileSpec(string id, PackageVersionSpec version, string path)
      : base(id, version)
    {
      Location = path.ToNormPath();
      IsLibrary = EnvironExtensions.IsLibraryFile(Location);
    }

    public LibraryFileSpec(LibraryFileSpec spec)
      : base(spec)
    {
      Location = spec.Location;
      IsLibrary = spec.IsLibrary;
    }

    public override bool TryResolvePath(IPathResolver resolver, out PackageSpec resolvedSpec)
    {
      resolvedSpec = null;
      // The resolved spec is rebuilt from the path alone, so its id becomes the file name and any
      // version from this spec is dropped.
      if (resolver.TryGet(Location, out string path))
      {
        resolvedSpec = new LibraryFileSpec(path);
        return true;
      }

      return false;
    }

    public override bool TryGetPath(out string path)
    {
      path = Location;
      // A null or empty location still goes out through path but reports false.
      return !string.IsNullOrEmpty(path);
    }
  }
}
