/*
 * Identifies a storage site by a name plus a registry taxonomy, and counts two identities equal
 * only when the base spec and the name both match.
 */
using System;
using Rhino.Runtime.Code.Registry;
using Rhino.Runtime.Code.Serialization;

namespace Rhino.Runtime.Code.Storage
{
  public class StorageSiteIdentity : StorageSiteSpec
  {
    public string Name
    {
      get;
      protected set;
    }

    [DataConstructor]
    protected StorageSiteIdentity()
    { }

    public StorageSiteIdentity(string name, string taxonomy)
      : base((RegistrySpec.SpecTaxonomy)taxonomy)
    {
      // An empty name is rejected the same as null.
      if ( string.IsNullOrEmpty(name) ) throw new ArgumentNullException("name");

      Name = name;

      Taxon.EnsureSpecific();
    }

    public override bool Equals(RegistrySpec other)
    {
      if ( base.Equals(other) )
      {
        // Names compare ordinally and case-sensitively.
        return other is StorageSiteIdentity s && Name == s.Name;
      }

      return false;
    }

    public override string ToString()
    {
      return Name + " (" + Taxon.Id + ")";
    }
  }
}
