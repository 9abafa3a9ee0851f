/*
 * Identifies a registered project server by a required name on top of the taxonomy matching it
 * inherits from ProjectServerSpec. Two identities are equal only when their names match exactly
 * and the base spec compares equal, while the hash comes from the base alone.
 */
using Rhino.Runtime.Code.Registry;
using Rhino.Runtime.Code.Serialization;
using System;

namespace Rhino.Runtime.Code.Projects
{
  public class ProjectServerIdentity : ProjectServerSpec
  {
    public string Name { get; protected set; }

    [DataConstructor]
    protected ProjectServerIdentity() { }

    public ProjectServerIdentity(string name, string taxonomy) : base(taxonomy)
    {
      // An empty name is rejected with the same ArgumentNullException as a null one.
      if(string.IsNullOrEmpty(name)) { throw new ArgumentNullException(nameof(name)); }

      Name = name;
      Taxon.EnsureSpecific();
    }

    #region Equality

    public static bool operator !=(ProjectServerIdentity? left, ProjectServerIdentity? right) { return !(left == right); }
    public static bool operator ==(ProjectServerIdentity? left, ProjectServerIdentity? right)
    {
      if(left is null) return right is null;
      return left.Equals(right);
    }

    public virtual bool Equals(ProjectServerIdentity? other)
    {
      if(other == null) { return false; }
      if(ReferenceEquals(this, other)) { return true; }

      return Name == other.Name
             && base.Equals(other);
    }

    public override bool Equals(object? obj)
    {
      if(obj == null) { return false; }
      if(ReferenceEquals(this, obj)) { return true; }

      return Equals(obj as ProjectServerIdentity);
    }

    /// <summary>
    /// Equal identities always have equal base parts, so hashing only the base stays consistent
    /// with Equals; identities differing only by name just share a hash bucket.
    /// </summary>
    public override int GetHashCode()
    {
      return base.GetHashCode();
    }
    #endregion

    public override string ToString()
    {
      return $"{Name} ({Taxon.Id})";
    }
  }
}
