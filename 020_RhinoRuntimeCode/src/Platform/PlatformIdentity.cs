/*
 * Identifies one platform as a registry spec with a taxonomy and version, plus a name, short name,
 * description, domain and a base URI built from the domain. The public constructor requires all
 * four descriptive strings and checks the taxon and version with EnsureSpecific. Equality extends
 * the base spec comparison with the descriptive strings when both sides are identities.
 */
using Rhino.Runtime.Code.Registry;
using Rhino.Runtime.Code.Serialization;
using System;

namespace Rhino.Runtime.Code.Platform {
  public class PlatformIdentity : PlatformSpec {

    /// <summary>
    /// The platform's name (ex: "Rhino")
    /// </summary>
    public string Name { get; protected set; }
    /// <summary>
    /// The shortname of the platform (ex: "Grasshopper")
    /// </summary>
    public string ShortName { get; protected set; }
    /// <summary>
    /// The desctiption of the platform (ex "Grasshopper Visual Programming Plugin")
    /// </summary>
    public string Description { get; protected set; }
    /// <summary>
    /// Represent the domain (Ex.: "rhino.grasshopper")
    /// </summary>
    public string Domain { get; protected set; }

    public Uri Base { get; protected set; }

    [DataConstructor]
    protected PlatformIdentity() { }
    /// <summary>
    /// The taxonomy string is cast to SpecTaxonomy and the System.Version is wrapped in a
    /// SpecVersion before any argument checks run.
    /// </summary>
    public PlatformIdentity(string name, string shortName, string description, string domain, string taxonomy, Version version) : base((RegistrySpec.SpecTaxonomy)taxonomy, new RegistryVersionedSpec.SpecVersion(version)) {
      // Each of the four strings must be non-empty; null and empty both throw
      // ArgumentNullException.
      if (string.IsNullOrEmpty(name))
        throw new ArgumentNullException(nameof(name));
      if (string.IsNullOrEmpty(shortName))
        throw new ArgumentNullException(nameof(shortName));
      if (string.IsNullOrEmpty(description))
        throw new ArgumentNullException(nameof(description));
      if (string.IsNullOrEmpty(domain))
        throw new ArgumentNullException(nameof(domain));
      Name = name;
      ShortName = shortName;
      Description = description;
      Domain = domain;
      // The URI is RhinoCode.Base followed by the domain and ".platform/"; for domain "a.b" the
      // result ends in "a.b.platform/".
      Base = new Uri($"{RhinoCode.Base}{domain}.platform/");

      Taxon.EnsureSpecific();
      Version.EnsureSpecific();
    }

    public override bool Equals(RegistrySpec other) {
      // Base equality must hold first; then the four strings are compared only if the other side
      // is also an identity.
      if (base.Equals(other)) {
        if (other is PlatformIdentity plat) {
          return Name == plat.Name
            && ShortName == plat.ShortName
            && Description == plat.Description
            && Domain == plat.Domain;
        }
        // A plain spec that is equal at the base level counts as equal to this identity.
        return true;
      }
      return false;
    }

    public override string ToString() {
      // For example, "Name @ Version (taxon id)".
      return $"{Name} @ {Version} ({Taxon.Id})";
    }
  }
}
