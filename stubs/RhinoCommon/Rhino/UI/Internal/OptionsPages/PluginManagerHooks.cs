// Stand-in for the host's plug-in manager hooks: what the package manager plug-in hands the host.
namespace Rhino.UI.Internal.OptionsPages
{
  public static class PluginManagerHooks
  {
    /// <summary>Installs a package file: path in; package name, whether it installed, Yak name and suffix out.</summary>
    public delegate bool InstallPackageFromFileDelegate(string path, out string packageName, out bool installed, out string yakPackageName, out string yakPackageSuffix);
    public static InstallPackageFromFileDelegate InstallPackageFromFile { get; set; }
    public static bool ApplicationRestartRequired { get; set; }
  }
}
