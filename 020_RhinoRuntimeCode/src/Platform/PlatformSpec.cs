using Rhino.Runtime.Code.Registry;
using Rhino.Runtime.Code.Serialization;
using System;

namespace Rhino.Runtime.Code.Platform {
  /// <summary>
  /// Registry spec for <see cref="IPlatform"/> registries
  /// </summary>
  public class PlatformSpec : RegistryVersionedSpec {

    /// <summary>
    /// Specifies a catch-all platform spec for any platform
    /// </summary>
    public static PlatformSpec Any { get; } = new PlatformSpec();

    /// <summary>
    /// Parses both taxonomy and version. On failure the out value is null.
    /// </summary>
    public static bool TryParse(string spec, out PlatformSpec platformSpec) {
      platformSpec = null;
      if (RegistryVersionedSpec.TryParse(spec, out var taxonomy, out var version)) {
        platformSpec = new PlatformSpec(taxonomy, version);
        return true;
      }
      return false;
    }

    #region Constructors

    /// <summary>
    /// Creates a <see cref="PlatformSpec"/> for serialization
    /// </summary>
    [DataConstructor]
    protected PlatformSpec() {
    }

    /// <summary>
    /// Constructs a specification with on a specific taxonomy and version.
    /// </summary>
    public PlatformSpec(SpecTaxonomy taxonomy, SpecVersion version) : base(taxonomy, version) {
    }

    /// <summary>
    /// Constructs a specification with on a specific taxonomy and version.
    /// </summary>
    public PlatformSpec(SpecTaxonomy taxonomy, Version version) : base(taxonomy, version) { }


    /// <summary>
    /// With no version given, the spec accepts any version.
    /// </summary>
    public PlatformSpec(string taxonomy) : this((SpecTaxonomy)taxonomy, SpecVersion.Any) { }
    public PlatformSpec(string taxonomy, SpecVersion version) : this((SpecTaxonomy)taxonomy, version) { }
    public PlatformSpec(string taxonomy, Version version) : base(taxonomy, version) { }
    public PlatformSpec(string taxonomy, string version) : this((SpecTaxonomy)taxonomy, (SpecVersion)version) { }

    #endregion
  }
}
