// Stand-in for one distribution (platform build) of a package version.
using System;

namespace Yak
{
  public class Distribution
  {
    /// <summary>"any", "win" or "mac".</summary>
    public string Platform { get; set; } = "any";

    /// <summary>Whether the distribution runs on this machine; strict accepts only one built for this platform, not "any".</summary>
    public bool IsCompatible(bool strict)
    {
      var here = Environment.OSVersion.Platform == PlatformID.MacOSX ? "mac" : "win";
      return Platform == here || (!strict && Platform == "any");
    }
  }
}
