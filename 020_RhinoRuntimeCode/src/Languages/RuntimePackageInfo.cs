using System;
using Rhino.Runtime.Code.Environments;
using Rhino.Runtime.Code.Serialization;

namespace Rhino.Runtime.Code.Languages
{
  /// <summary>
  /// Read/write specification that manages the runtime package information.
  /// </summary>
  public class RuntimePackageInfo
    : ISerializable
    , IEquatable<RuntimePackageInfo>
    , IEquatable<RuntimePackage>
  {
    /// <summary>
    /// Gets the unique identification string of the library package.
    /// </summary>
    public string Id { get; protected set; }

    /// <summary>
    /// Gets the target architecture of the library package.
    /// </summary>
    public TargetArchitecture Architecture { get; protected set; }

    /// <summary>
    /// Gets the version of the library package.
    /// </summary>
    public PackageVersion Version { get; protected set; }

    /// <summary>
    /// Initializes a new instance of the <see cref="RuntimePackageInfo"/> class.
    /// Normally this constructor is reserved for serialization purposes only, but is provided to allow
    /// a subclass to provide additional data.  Use the <see cref="DataConstructorAttribute"/> in
    /// subclasses to allow serialization of the additional data.
    /// </summary>
    [DataConstructor]
    protected RuntimePackageInfo()
    {
    }

    /// <summary>
    /// Initializes a new instance of the <see cref="RuntimePackageInfo"/> class
    /// from the information in the specified runtime package.
    /// </summary>
    /// <param name="package">The runtime package from which to extract the information.</param>
    public RuntimePackageInfo(RuntimePackage package)
    {
      // This copies exactly the three fields that Equals(RuntimePackage) compares, so an info
      // built here equals its source package.
      Id = package.Id;
      Architecture = package.Architecture;
      Version = package.Version;
    }

    /// <summary>
    /// Initializes a new instance of the <see cref="RuntimePackageInfo"/> class.
    /// </summary>
    /// <param name="id">The unique id assigned to this library package.</param>
    /// <param name="targetArchitecture">The target architecture of this library package.</param>
    /// <param name="packageVersion">The version of this library package.</param>
    public RuntimePackageInfo(string id, TargetArchitecture targetArchitecture, PackageVersion packageVersion)
    {
      Id = id;
      Architecture = targetArchitecture;
      Version = packageVersion;
    }

    #region Operators

    public static bool operator !=(RuntimePackageInfo left, RuntimePackageInfo right) => !(left == right);

    public static bool operator ==(RuntimePackageInfo left, RuntimePackageInfo right)
    {
      if (left is null)
        return right is null;

      return left.Equals(right);
    }

    public static bool operator !=(RuntimePackageInfo left, RuntimePackage right) => !(left == right);

    /// <summary>
    /// This lets a stored info be compared directly with a live package. A null info equals only a
    /// null package.
    /// </summary>
    public static bool operator ==(RuntimePackageInfo left, RuntimePackage right)
    {
      if (left is null)
        return right is null;

      return left.Equals(right);
    }

    #endregion

    #region Interface >> IEquatable

    /// <summary>
    /// Id, architecture and version must all match. Id uses ordinal string equality.
    /// </summary>
    public virtual bool Equals(RuntimePackageInfo other)
    {
      if (other is null)
        return false;

      return (Id == other.Id
        && Architecture == other.Architecture
        && Version == other.Version);
    }

    public virtual bool Equals(RuntimePackage other)
    {
      if (other is null)
        return false;

      return (Id == other.Id
        && Architecture == other.Architecture
        && Version == other.Version);
    }

    #endregion

    #region Interface >> ISerializable

    public override bool Equals(object obj)
    {
      if (obj is null)
        return false;

      if (ReferenceEquals(this, obj))
        return true;

      if (obj is RuntimePackageInfo pkg)
        return Equals(pkg);

      if (obj is RuntimePackage pack)
        return Equals(pack);

      // Only other types reach this line. The same-reference case was handled above, so the base
      // reference comparison yields false here.
      return base.Equals(obj);
    }

    /// <summary>
    /// This hashes Id only. Equal instances always share an Id, so the hash stays consistent, while
    /// infos differing only in architecture or version land in the same bucket.
    /// </summary>
    public override int GetHashCode() => Id.GetHashCode();

    /// <inheritdoc />
    public virtual void Read(IReader reader)
    {
      // These keys must stay identical to those used in Write: "id", "arch" and "version".
      Id = reader.ReadString("id");
      Architecture = reader.ReadEnum<TargetArchitecture>("arch");
      Version = reader.Read<PackageVersion>("version");
    }

    /// <inheritdoc />
    public virtual void Write(IWriter writer)
    {
      writer.WriteString("id", Id);
      writer.WriteEnum("arch", Architecture);
      writer.Write("version", Version);
    }

    #endregion
  }
}
