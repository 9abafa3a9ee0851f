using Rhino.Runtime.Code.Serialization;

#pragma warning disable CS1591, CS1572, CS1573

namespace Rhino.Runtime.Code
{
  /// <summary>
  /// Specifies the target runtime of an entity in Rhino.
  /// <para>
  /// Note that this does not specify which runtime hosts a Rhino component.
  /// For example, Rhino could be hosted on NETCLR but target .NET Core.
  /// </para>
  /// </summary>
  public enum TargetRuntime
  {
    /// <summary>
    /// The EnumValueName strings are the serialized forms.
    /// </summary>
    [EnumValueName("netcore")] NETCoreCLR,
    [EnumValueName("netclr")] NETCLR
  }

  /// <summary>
  /// The values are explicit and 2 is unused, so stored numbers stay fixed; never renumber these
  /// members.
  /// </summary>
  public enum TargetArchitecture
  {
    [EnumValueName("any")] Any = 0,
    [EnumValueName("x64")] X64 = 1,
    [EnumValueName("arm64")] Arm64 = 3
  }

  /// <summary>
  /// Serialized by the names shown, including their mixed case.
  /// </summary>
  public enum TargetOS
  {
    [EnumValueName("any")] Any,
    [EnumValueName("macOS")] macOS,
    [EnumValueName("unix")] Unix,
    [EnumValueName("linux")] Linux,
    [EnumValueName("windows")] Windows,
    [EnumValueName("iOS")] iOS
  }
}
#pragma warning restore CS1591, CS1572, CS1573
