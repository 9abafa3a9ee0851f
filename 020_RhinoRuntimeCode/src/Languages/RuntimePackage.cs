using System;
using System.Reflection;
using Rhino.Runtime.Code.Environments;

namespace Rhino.Runtime.Code.Languages
{
  /// <summary>
  /// Describes an embedded code library package that is configured by its respective language runtime initialization.
  /// </summary>
  public class RuntimePackage : EmbeddedResource
  {
    /// <summary>
    /// Gets the unique identification string of this library package.
    /// </summary>
    public string Id { get; }

    /// <summary>
    /// Gets the target architecture of this library package.
    /// </summary>
    public TargetArchitecture Architecture { get; }

    /// <summary>
    /// Gets the version of this library package.
    /// </summary>
    public PackageVersion Version { get; protected set; }

    /// <summary>
    /// Initializes a new instance of the <see cref="RuntimePackage"/> class
    /// based on the Rhino.Runtime.Code library and the specified resource key.
    /// </summary>
    /// <param name="id">The unique id assigned to this library package.</param>
    /// <param name="assembly">The assembly containing the resource.</param>
    /// <param name="key">The key identifying the embedded resource.</param>
    /// <param name="architecture">The target architecture of this library package.</param>
    public RuntimePackage(string id, Assembly assembly, string key, TargetArchitecture architecture = TargetArchitecture.Any)
      : base(assembly, key)
    {
      Id = id;
      Architecture = architecture;
      // The version comes from the assembly that holds the resource, so every package embedded in
      // one assembly reports the same version.
      Version = new PackageVersion(assembly.GetName().Version);
    }

    protected override string GetExtractFileName()
    {
      // This takes the first 8 hex digits of a fresh GUID, so key "pkg" gives something like
      // "pkg.3f2a9c1b". Each call yields a new name, so repeated extractions of one resource get
      // distinct file names.
      var desc = Guid.NewGuid().ToString().ToLower().Substring(0, 8);
      return $"{ResourceKey}.{desc}";
    }
  }
}
