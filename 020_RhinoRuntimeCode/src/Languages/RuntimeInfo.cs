using System;
using Rhino.Runtime.Code.Serialization;

namespace Rhino.Runtime.Code.Languages
{
  /// <summary>
  /// Read/write specification that manages the runtime information.
  /// </summary>
  public class RuntimeInfo
    : ISerializable
    , IEquatable<RuntimeInfo>
  {
    /// <summary>
    /// Gets the target architecture of the runtime.
    /// </summary>
    public TargetArchitecture Architecture { get; protected set; } = RhinoCode.TargetArchitecture;

    /// <summary>
    /// Initializes a new instance of the <see cref="RuntimeInfo"/> class.
    /// Normally this constructor is reserved for serialization purposes only, but is provided to allow
    /// a subclass to provide additional data.  Use the <see cref="DataConstructorAttribute"/> in
    /// subclasses to allow serialization of the additional data.
    /// </summary>
    [DataConstructor]
    public RuntimeInfo()
    { }

    #region Operators

    public static bool operator !=(RuntimeInfo left, RuntimeInfo right) => !(left == right);

    /// <summary>
    /// Two nulls are equal, and a null never equals a non-null. Any other case goes to the virtual
    /// Equals, so subclass overrides take part.
    /// </summary>
    public static bool operator ==(RuntimeInfo left, RuntimeInfo right)
    {
      if (left is null)
        return right is null;

      return left.Equals(right);
    }

    #endregion

    #region Interface >> IEquatable

    /// <summary>
    /// Only Architecture is compared. Subclasses that add data stay equal whenever their
    /// architectures match, unless they override this and GetHashCode together.
    /// </summary>
    public virtual bool Equals(RuntimeInfo other)
    {
      if (other is null)
        return false;

      return (Architecture == other.Architecture);
    }

    #endregion

    #region Interface >> ISerializable

    public override bool Equals(object obj)
    {
      if (obj is null)
        return false;

      if (ReferenceEquals(this, obj))
        return true;

      if (obj is RuntimeInfo info)
        return Equals(info);

      return false;
    }

    /// <summary>
    /// This hashes the same field that Equals compares, so equal instances always hash alike.
    /// </summary>
    public override int GetHashCode() => Architecture.GetHashCode();

    /// <inheritdoc />
    public virtual void Read(IReader reader)
    {
      Architecture = reader.ReadEnum<TargetArchitecture>("arch");
    }

    /// <inheritdoc />
    public virtual void Write(IWriter writer)
    {
      writer.WriteEnum("arch", Architecture);
    }

    #endregion
  }
}
