/*
 * Names a single query by a name plus a taxonomy and compares identities by value: two are equal
 * when their names match and the inherited spec compares equal.
 */
using System;
using Rhino.Runtime.Code.Registry;
using Rhino.Runtime.Code.Serialization;

namespace Rhino.Runtime.Code.Execution.Profiling
{
  /// <summary>
  /// Query identity.
  /// </summary>
  public sealed class QueryIdentity : QuerySpec
  {
    /// <summary>
    /// Create a new instance.
    /// </summary>
    /// <param name="name">Name of the query.</param>
    /// <param name="taxonomy">Taxonomy of the query.</param>
    public QueryIdentity(string name, string taxonomy) : base(taxonomy)
    {
      // An empty name is rejected as well, with the same ArgumentNullException as a null one.
      if (string.IsNullOrEmpty(name))
      {
        throw new ArgumentNullException(nameof(name));
      }

      Name = name;
      Taxon.EnsureSpecific();
    }

    /// <inheritdoc />
    [DataConstructor]
    private QueryIdentity() { }

    /// <summary>
    /// Name of the query.
    /// </summary>
    public string Name { get; }

    /// <inheritdoc />
    public static bool operator !=(QueryIdentity left, QueryIdentity right)
    {
      return !(left == right);
    }

    /// <inheritdoc />
    public static bool operator ==(QueryIdentity left, QueryIdentity right)
    {
      if (ReferenceEquals(left, null))
      {
        return ReferenceEquals(right, null);
      }

      return left.Equals(right);
    }

    /// <inheritdoc />
    public bool Equals(QueryIdentity other)
    {
      // This null test goes through the overloaded ==, which settles a null side with
      // ReferenceEquals, so it does not loop back into Equals.
      if (other ==  null)
      {
        return false;
      }

      if (ReferenceEquals(this, other))
      {
        return true;
      }

      return Name == other.Name && base.Equals((RegistrySpec) other);
    }

    /// <inheritdoc />
    public override bool Equals(object obj)
    {
      return Equals(obj as QueryIdentity);
    }

    /// <inheritdoc />
    public override int GetHashCode()
    {
      // Only the inherited spec feeds the hash, so identities that differ only by name share a
      // hash, while equal identities still always hash alike.
      return base.GetHashCode();
    }

    /// <inheritdoc />
    public override string ToString()
    {
      return $"{Name} ({Taxon.Id})";
    }
  }
}
