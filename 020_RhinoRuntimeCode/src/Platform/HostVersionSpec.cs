/*
 * Version constraint for hosts built on PackageVersionSpec, where Any is the default-constructed
 * spec. Matching always uses the exact compare rule. Reading accepts either separate numeric
 * entries or whatever shape the base reader understands.
 */
using Rhino.Runtime.Code.Environments;
using Rhino.Runtime.Code.Serialization;
using System;

namespace Rhino.Runtime.Code.Platform {
  public class HostVersionSpec : PackageVersionSpec, ISerializable {

    public static HostVersionSpec Any { get; } = new HostVersionSpec();

    [DataConstructor]
    protected HostVersionSpec() { }

    public HostVersionSpec(int major) : base(major) { }
    /// <summary>
    /// The uint value is cast to int, so a value above int.MaxValue wraps to a negative major.
    /// </summary>
    public HostVersionSpec(uint major) : base((int)major) { }
    public HostVersionSpec(uint major, uint minor) : base((int)major, (int)minor) { }
    public HostVersionSpec(int major, int minor) : base(major, minor) { }
    public HostVersionSpec(int major, int minor, string prerelease) : base(major, minor, prerelease) { }
    public HostVersionSpec(int major, int minor, int patch) : base(major, minor, patch) { }
    public HostVersionSpec(int major, int minor, int patch, string prerelease) : base(major, minor, patch, prerelease) { }
    public HostVersionSpec(int major, int minor, int patch, string prerelease, int build) : base(major, minor, patch, prerelease, build) { }
    public HostVersionSpec(int major, int minor, int patch, int build) : base(major, minor, patch, build) { }
    public HostVersionSpec(string version) : base(version) { }
    public HostVersionSpec(Version version) : base(version) { }


    public bool Matches(HostVersion version) {
      // Uses the exact version compare rule of PackageSpec.
      return base.Matches(version, PackageSpec.VersionCompareRule.Exact);
    }

    #region ISerializable

    public override void Read(IReader reader) {
      // A "major" integer selects the numeric layout; minor, patch and build are then each
      // optional and keep their prior values when absent.
      if (reader.TryReadInt32("major", out var major)) {
        Major = major;
        if (reader.TryReadInt32("minor", out var minor)) {
          Minor = minor;
        }
        if (reader.TryReadInt32("patch", out var patch)) {
          Patch = patch;
        }
        if (reader.TryReadInt32("build", out var build)) {
          Build = build;
        }
      } else {
        // Without a "major" entry, the whole spec is read by the base class.
        base.Read(reader);
      }
    }

    #endregion
  }
}
