/*
 * Library file entries supplied by a platform package; both constructors set the description and
 * mark the file as available on the platform, differing only in whether an id and version are
 * given.
 */
using Rhino.Runtime.Code.Environments;

namespace Rhino.Runtime.Code.Platform
{
  /// <summary>
  /// Represents a file within a platform package.
  /// </summary>
  public class PlatformLibraryFile : LibraryFile
  {
    public PlatformLibraryFile(string path, string description)
      : base(path)
    {
      Description = description;
      Availability = PackageAvailability.AvailableOnPlatform;
    }

    public PlatformLibraryFile(string id, PackageVersion version, string path, string description)
      : base(id, version, path)
    {
      Description = description;
      Availability = PackageAvailability.AvailableOnPlatform;
    }
  }
}
