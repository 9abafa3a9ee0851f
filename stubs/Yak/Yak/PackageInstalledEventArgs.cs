// Stand-in for the package manager client's "package installed" event data.
using System;

namespace Yak
{
  public class PackageInstalledEventArgs : EventArgs
  {
    public PackageInstalledEventArgs(string name, string version, string path, bool isUpdate)
    {
      Name = name; Version = version; Path = path; IsUpdate = isUpdate;
    }
    public string Name { get; }
    public string Version { get; }
    /// <summary>The folder the package was unpacked to.</summary>
    public string Path { get; }
    /// <summary>True when another version of the package was installed before.</summary>
    public bool IsUpdate { get; }
  }
}
