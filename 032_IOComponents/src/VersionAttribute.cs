using System;

using Grasshopper.Kernel;

namespace IOComponents
{
  /// <summary>
  /// Records the program version from which a component has the given exposure.
  /// </summary>
  [AttributeUsage(AttributeTargets.Class, AllowMultiple = true, Inherited = false)]
  public sealed class VersionAttribute : Attribute
  {
    public VersionAttribute(string version, GH_Exposure exposure)
    {
      Version = new Version(version);
      Exposure = exposure;
    }

    public Version Version { get; }
    public GH_Exposure Exposure { get; }
  }
}
