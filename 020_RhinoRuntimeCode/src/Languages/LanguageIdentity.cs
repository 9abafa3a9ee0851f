/*
 * Identifies a language by a required name plus the taxonomy and version held by the LanguageSpec
 * base, and formats that identity into display strings. The constructor rejects an empty name and
 * requires both taxon and version to be specific. Equality first defers to the base spec
 * comparison and then also compares names.
 */
using System;
using System.Text;
using Rhino.Runtime.Code.Registry;
using Rhino.Runtime.Code.Serialization;

namespace Rhino.Runtime.Code.Languages
{
  using static FastArgumentChecks;

  public class LanguageIdentity : LanguageSpec
  {
    public string Name { get; }

    [DataConstructor]
    protected LanguageIdentity() { }

    public LanguageIdentity(
      string name, string taxonomy, Version version) : base((RegistrySpec.SpecTaxonomy)taxonomy, new RegistryVersionedSpec.SpecVersion(version))
    {
      // A null or empty name both throw ArgumentNullException, not ArgumentException.
      if (string.IsNullOrEmpty(name)) throw new ArgumentNullException(nameof(name));
      Name = name;
      Taxon.EnsureSpecific();
      Version.EnsureSpecific();
    }

    public string GetNameWithMajor()
    {
      StringBuilder builder = new StringBuilder();
      builder.Append(Name);
      builder.Append(' ');
      builder.Append(Version.Major);
      // A zero major version alone is ambiguous, so the minor is added: 0.4.2 gives "Name 0.4",
      // while 3.1 gives "Name 3".
      if (Version.Major == 0)
      {
        
        builder.Append('.');
        builder.Append(Version.Minor);
      }
        
      return builder.ToString();
    }

    public string GetNameWithMajorMinor()
    {
      var builder = new StringBuilder();
      builder.Append(Name);
      builder.Append(' ');
      builder.Append(Version.Major);
      builder.Append('.');
      builder.Append(Version.Minor);
      return builder.ToString();
    }

    public string GetNameWithVersion()
    {
      var builder = new StringBuilder();
      builder.Append(Name);
      builder.Append(' ');
      builder.Append(Version);
      return builder.ToString();
    }

    public override bool Equals(RegistrySpec other)
    {
      if (base.Equals(other))
      {
        // Names are compared only when the other spec is also a LanguageIdentity and a different
        // instance; a base-equal spec of another type counts as equal.
        if (other is LanguageIdentity identity && !ReferenceEquals(this, other))
        {
          return Name == identity.Name;
        }
        return true;
      }

      return false;
    }

    public override string ToString() => $@"{Name} {Version} ({Taxon.Id})";
  }
}
