// Stand-in for the host's platform switches used by its property pages.
namespace Rhino.UI.ObjectProperties
{
  public static class HostUtilsRunningOn
  {
    public static bool Windows => System.Environment.OSVersion.Platform == System.PlatformID.Win32NT;
  }
}
