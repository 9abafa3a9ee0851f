using System.Collections.Generic;
using System.Linq;
using Rhino.Runtime.Code.Environments;
using Rhino.Runtime.Code.Serialization;

namespace Rhino.Runtime.Code.Languages
{
  /// <summary>
  /// Read/write specification that manages the runtime configuration information.
  /// </summary>
  /// <typeparam name="TRuntimeInfo">The type of the runtime information.</typeparam>
  /// <typeparam name="TPackageInfo">The type of the package information.</typeparam>
  public class RuntimeConfigs<TRuntimeInfo, TPackageInfo>
    : ISerializable
    where TRuntimeInfo : ISerializable, new()
    where TPackageInfo : ISerializable
  {
    /// <summary>
    /// Gets the runtime information (i.e. architecture, toolchain, etc.)
    /// </summary>
    public TRuntimeInfo RuntimeInfo { get; protected set; } = new TRuntimeInfo();

    /// <summary>
    /// Gets the packages wrapped in this information specification.
    /// </summary>
    public ICollection<TPackageInfo> Packages { get; protected set; } = new HashSet<TPackageInfo>();

    /// <summary>
    /// Initializes a new instance of the <see cref="RuntimeConfigs{TRuntimeInfo,TPackageInfo}"/> class.
    /// Normally this constructor is reserved for serialization purposes only, but is provided to allow
    /// a subclass to provide additional data.  Use the <see cref="DataConstructorAttribute"/> in
    /// subclasses to allow serialization of the additional data.
    /// </summary>
    [DataConstructor]
    public RuntimeConfigs()
    { }

    #region Interface >> ISerializable

    /// <inheritdoc />
    public virtual void Read(IReader reader)
    {
      // The stored "runtime" value replaces the default instance made at construction.
      RuntimeInfo = reader.Read<TRuntimeInfo>("runtime");
      // A missing "packages" entry leaves Packages as it was, which is the empty set after
      // construction. Duplicates in the array collapse under TPackageInfo equality.
      if (reader.TryReadArray("packages", out TPackageInfo[] packages))
        Packages = new HashSet<TPackageInfo>(packages);
    }

    /// <inheritdoc />
    public virtual void Write(IWriter writer)
    {
      writer.Write("runtime", RuntimeInfo);
      // An empty collection writes no "packages" entry at all. Read then keeps its empty default,
      // so a save and load round trip still gives an empty set.
      if (Packages.Any())
        writer.WriteArray("packages", Packages);
    }

    #endregion
  }
}
