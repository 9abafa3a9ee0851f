// Stand-in for the host's licence utilities: the licence service stand-in always refuses.
namespace Rhino.PlugIns
{
  public static class LicenseUtils
  {
    /// <summary>Sign-in to the licence service: refused.</summary>
    public static bool LoginToCloudZoo()
    {
      RhinoApp.WriteLine("The licence service refused the sign-in.");
      return false;
    }
    /// <summary>Sign-out from the licence service: refused.</summary>
    public static bool LogoutOfCloudZoo()
    {
      RhinoApp.WriteLine("The licence service refused the sign-out.");
      return false;
    }
  }
}
