/*
 * Gives host versions their own type over PackageVersion, with every constructor forwarding its
 * arguments unchanged to the base. Zero is the shared version 0 that Host uses as its no-version
 * value and that its constructors refuse.
 */
using Rhino.Runtime.Code.Environments;
using Rhino.Runtime.Code.Serialization;
using System;

namespace Rhino.Runtime.Code.Platform {
  public class HostVersion : PackageVersion {
    /// <summary>
    /// Constructed from major 0; Host compares versions against this instance to spot an empty one.
    /// </summary>
    public static HostVersion Zero { get; } = new HostVersion(0);

    [DataConstructor]
    protected HostVersion() { }

    public HostVersion(int major) : base(major) { }
    public HostVersion(int major, int minor) : base(major, minor) { }
    public HostVersion(int major, int minor, string prerelease) : base(major, minor, prerelease) { }
    public HostVersion(int major, int minor, int patch) : base(major, minor, patch) { }
    public HostVersion(int major, int minor, int patch, string prerelease) : base(major, minor, patch, prerelease) { }
    public HostVersion(int major, int minor, int patch, string prerelease, int build) : base(major, minor, patch, prerelease, build) { }
    public HostVersion(int major, int minor, int patch, int build) : base(major, minor, patch, build) { }
    public HostVersion(string version) : base(version) { }
    public HostVersion(Version version) : base(version) { }
    public HostVersion(HostVersion version) : base(version) { }
  }
}
