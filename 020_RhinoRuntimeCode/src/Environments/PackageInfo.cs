/*
 * Abstract base for package metadata whose identity is the pair of Id and Version: CompareTo
 * orders by Id then Version, and Equals and all comparison operators route through it. Setters are
 * protected, so values come from the constructors, which chain into the four-argument form, or
 * from the copy constructor. GetHashCode uses Id alone, which stays consistent with equality
 * because equal packages always share an Id.
 */
using System;
using System.Text;

namespace Rhino.Runtime.Code.Environments
{
  public abstract class PackageInfo : IPackageInfo
  {
    public virtual TargetArchitecture Architecture
    {
      get;
      protected set;
    }

    public virtual string Id
    {
      get;
      protected set;
    } = string.Empty;

    public virtual PackageVersion Version
    {
      get;
      protected set;
    } = PackageVersion.Zero;

    public virtual PackageAvailability Availability
    {
      get;
      protected set;
    } = PackageAvailability.AvailableOnProvider;

    public virtual string Title
    {
      get;
      protected set;
    } = string.Empty;

    public virtual string Description
    {
      get;
      protected set;
    } = string.Empty;

    public virtual string Authors
    {
      get;
      protected set;
    } = string.Empty;

    public virtual string License
    {
      get;
      protected set;
    } = string.Empty;

    public virtual string Copyright
    {
      get;
      protected set;
    } = string.Empty;

    public virtual string Tags
    {
      get;
      protected set;
    } = string.Empty;


    protected PackageInfo() { }

    protected PackageInfo(string id, string title) : this(id, PackageVersion.Zero, title, string.Empty) { }

    protected PackageInfo(string id, PackageVersion version) : this(id, version, string.Empty, string.Empty) { }

    protected PackageInfo(string id, PackageVersion version, string title) : this(id, version, title, string.Empty) { }

    protected PackageInfo(string id, string title, string description) : this(id, PackageVersion.Zero, title, description) { }

    protected PackageInfo(string id, PackageVersion version, string title, string description)
    {
      Id = id;
      Version = version;
      Title = title;
      Description = description;
    }

    /// <inheritdoc cref="IPackageInfo" />
    protected PackageInfo(PackageInfo package)
    {
      Id = package.Id;
      Version = package.Version;
      Architecture = package.Architecture;
      Availability = package.Availability;
      Title = package.Title;
      Description = package.Description;

      Authors = package.Authors;
      License = package.License;
      Copyright = package.Copyright;
      Tags = package.Tags;
    }

    public static bool operator !=(PackageInfo left, PackageInfo right)
    {
      return !(left == right);
    }

    /// <summary>
    /// A null left equals only a null right; a null right with a non-null left reaches CompareTo,
    /// which returns 1, so the result is false.
    /// </summary>
    public static bool operator ==(PackageInfo left, PackageInfo right)
    {
      if (left is null) return right is null;

      return left.CompareTo(right) == 0;
    }

    /// <summary>
    /// Null sorts lowest: null &gt;= null is true, null &gt;= x is false, and x &gt;= null is true.
    /// </summary>
    public static bool operator >=(PackageInfo left, PackageInfo right)
    {
      if (left is null) return right is null;
      if (right is null) return true;

      return left.CompareTo(right) >= 0;
    }

    /// <summary>
    /// Mirror of the &gt;= rules: null &lt;= x is true, x &lt;= null is false, null &lt;= null is
    /// true.
    /// </summary>
    public static bool operator <=(PackageInfo left, PackageInfo right)
    {
      if (right is null) return left is null;
      if (left is null) return true;

      return left.CompareTo(right) <= 0;
    }

    /// <summary>
    /// Strict ordering with null lowest: null &gt; anything is false, and x &gt; null is true
    /// because left is already known non-null.
    /// </summary>
    public static bool operator >(PackageInfo left, PackageInfo right)
    {
      if (left is null) return false;
      if (right is null) return left != null;

      return left.CompareTo(right) > 0;
    }

    public static bool operator <(PackageInfo left, PackageInfo right)
    {
      if (right is null) return false;
      if (left is null) return right != null;

      return left.CompareTo(right) < 0;
    }

    /// <inheritdoc />
    public virtual int CompareTo(IPackageInfo other)
    {
      // A non-null package sorts after null, matching the operators.
      if (other == null) return 1;

      // Id uses string.CompareTo, which is culture-sensitive, and Version only breaks ties; equal
      // Ids with versions 1.0 and 2.0 give a negative result.
      int delta = Id.CompareTo(other.Id);
      if (delta != 0) return delta;

      delta = Version.CompareTo(other.Version);
      if (delta != 0) return delta;

      return 0;
    }

    /// <inheritdoc />
    public virtual bool Equals(IPackageInfo other)
    {
      return CompareTo(other) == 0;
    }

    /// <inheritdoc />
    public override bool Equals(object obj)
    {
      return Equals(obj as IPackageInfo);
    }

    /// <inheritdoc />
    public override int GetHashCode()
    {
      // Packages differing only by version share a hash bucket, while equal packages still hash
      // alike.
      return Id.GetHashCode();
    }

    /// <inheritdoc />
    public override string ToString()
    {
      // Builds Id, then ==Version unless the version matches PackageVersionSpec.Any, then the
      // architecture in parentheses unless it is Any; Id foo at 1.2 with Any architecture gives
      // foo==1.2.
      var sb = new StringBuilder(Id);

      if (PackageVersionSpec.Any != Version)
      {
        sb.Append("==");
        sb.Append(Version);
      }

      if (Architecture != TargetArchitecture.Any)
      {
        sb.Append(" (");
        sb.Append(Architecture);
        sb.Append(")");
      }

      return sb.ToString();
    }
  }
}
