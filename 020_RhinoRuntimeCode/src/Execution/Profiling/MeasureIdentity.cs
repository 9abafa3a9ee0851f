using System;
using Rhino.Runtime.Code.Execution.Profiling.Measures;
using Rhino.Runtime.Code.Registry;
using Rhino.Runtime.Code.Serialization;

namespace Rhino.Runtime.Code.Execution.Profiling
{
  /// <summary>
  /// A class that contains the identity of the measure.
  /// </summary>
  public sealed class MeasureIdentity : MeasureSpec
  {
    /// <summary>
    /// Create a new instance.
    /// </summary>
    /// <param name="name">Name of the measure.</param>
    /// <param name="taxonomy">Taxonomy of the measure.</param>
    public MeasureIdentity(string name, string taxonomy) : base(taxonomy)
    {
      // An empty name is rejected as well as null; both throw ArgumentNullException.
      if (string.IsNullOrEmpty(name))
      {
        throw new ArgumentNullException(nameof(name));
      }

      Name = name;
      Taxon.EnsureSpecific();
    }

    /// <inheritdoc />
    [DataConstructor]
    private MeasureIdentity() { }

    /// <summary>
    /// The identities name.
    /// </summary>
    public string Name { get; }

    /// <inheritdoc />
    public static bool operator !=(MeasureIdentity left, MeasureIdentity right)
    {
      return !(left == right);
    }

    /// <inheritdoc />
    public static bool operator ==(MeasureIdentity left, MeasureIdentity right)
    {
      // Two null identities are equal, and a null and a non-null identity never are.
      if (ReferenceEquals(left, null))
      {
        return ReferenceEquals(right, null);
      }

      return left.Equals(right);
    }

    /// <inheritdoc />
    public bool Equals(MeasureIdentity other)
    {
      // This goes through the overloaded ==. For a non-null other, it calls back into Equals with
      // null, which ends at this same check.
      if (other == null)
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
      // Any object that is not a MeasureIdentity, including a plain MeasureSpec, compares unequal.
      return Equals(obj as MeasureIdentity);
    }

    /// <inheritdoc />
    public override int GetHashCode()
    {
      // Only the base spec feeds the hash. Equal identities therefore hash alike, and identities
      // that differ only by Name share a bucket.
      return base.GetHashCode();
    }

    /// <inheritdoc />
    public override string ToString()
    {
      // Example: name "Run" with taxon id "x.y" prints "Run (x.y)".
      return $"{Name} ({Taxon.Id})";
    }
  }
}
