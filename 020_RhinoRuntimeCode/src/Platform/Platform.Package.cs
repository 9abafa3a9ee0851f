using Rhino.Runtime.Code.Environments;

namespace Rhino.Runtime.Code.Platform {

  /// <summary>
  /// Immutable definition of a platform-specific package required at runtime and compile-time.
  /// </summary>
  public class PlatformPackage : LibraryFile {
    /// <summary>
    /// Construct the underlying package immutable definition
    /// </summary>
    public PlatformPackage(string id, PackageVersion version, string path, string description)
    : base(id, version, path) {
      Description = description;
      // Every platform package is marked as available on the platform, whatever the base type
      // would set.
      Availability = PackageAvailability.AvailableOnPlatform;
    }
  }
}
