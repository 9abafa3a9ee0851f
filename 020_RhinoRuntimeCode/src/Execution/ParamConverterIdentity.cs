/*
 * Identifies one parameter value converter by a non-empty Guid and a name on top of a specific
 * taxonomy, and compares and prints identities from those three parts.
 */
using System;
using Rhino.Runtime.Code.Serialization;

namespace Rhino.Runtime.Code.Execution
{
  public class ParamConverterIdentity : ParamConverterSpec
  {
    public string Name { get; protected set; }
    public Guid Id { get; protected set; } = Guid.Empty;
    [DataConstructor]
    protected ParamConverterIdentity()
    {

    }
    public ParamConverterIdentity(Guid id, string name, string taxonomy) : base(taxonomy)
    {
      // Rejects an empty Guid or name, then requires the taxonomy to be specific.
      if (id == Guid.Empty)
        throw new ArgumentException("Id can not be empty", nameof(id));

      if (string.IsNullOrEmpty(name))
        throw new ArgumentNullException(nameof(name));

      Id = id;
      Name = name;
      Taxon.EnsureSpecific();
    }

    public override bool Equals(Registry.RegistrySpec other)
    {
      if (base.Equals(other))
      {
        ParamConverterIdentity paramConverterIdentity = other as ParamConverterIdentity;
        // When the other spec is a plain spec and not an identity, matching the base spec is
        // enough; otherwise Id and Name must also be equal.
        return ((paramConverterIdentity == null) ? true : ((Id == paramConverterIdentity.Id) && (Name == paramConverterIdentity.Name)));
      }
      return false;
    }
    public override string ToString()
    {
      return $"{Name} ({ Taxon.Id}) [{Id}]";
    }
  }
}
