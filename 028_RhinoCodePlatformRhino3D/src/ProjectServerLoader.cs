/*
 * Supplies the Rhino 3D project and project server through two static factories, each returning a
 * new instance on every call with no state shared between calls, and keeps build-identifying
 * constants beside them. The const fields are copied into any assembly compiled against them, so
 * callers hold the values from their own build.
 */
using Rhino.Runtime.Code.Projects;
using RhinoCodePlatform.Projects;

namespace RhinoCodePlatform.Rhino3D
{
  internal static class ProjectServerLoader
  {
    public static IProject CreateProject()
    {
      return new Rhino3DProject();
    }

    public static IProjectServer StartProjectServer()
    {
      return new Rhino3DProjectServer();
    }
  }

  internal static class RhinoBuildConstants
  {
    public const string VERSION_STRING             = "8.9.24194.18121";
    public const string MAJOR_MINOR_VERSION_STRING = "8.9";
    public const string MAJOR_VERSION_STRING       = "8";
    public const int MAJOR_VERSION = 8;
    public const int MINOR_VERSION = 9;
    public const int YEAR          = 2024;
    public const int MONTH         = 7;
    public const int DAY_OF_MONTH  = 12;
    public const int HOUR          = 18;
    public const int MINUTE        = 12;
    public const bool PRE_RELEASE  = false;
    public const bool USE_COMMERCIAL_LICENSE = true;

    public const string GoogleAnalyticsRhinoTrackingID = "UA-000000-00";

    public static string RegistryRoot
    {
      // The key path is rebuilt from MAJOR_VERSION on each get, so it follows that constant with
      // no second string to keep in step.
      get { return $"Software\\TelteRa\\Rhinoceros\\{MAJOR_VERSION}.0"; }
    }

    // The accessor must have the same name in all versions. The GUID might need updating though, since
    // it should always be unique.
    public static readonly System.Guid LICENSE_GUID_V7_COMMERCIAL = new System.Guid("59FF75C9-9C71-4EF8-A290-6B590F3FC63A");
    public static readonly System.Guid LICENSE_GUID_V8_COMMERCIAL = new System.Guid("868C63F5-3760-4A45-8600-5399CC57B47C");
    public static readonly System.Guid LICENSE_GUID_V6_WIP = new System.Guid("06BB1079-5A56-47A1-AD6D-0B45183D894B");
    /// <summary>
    /// THIS and PREV are aliases of the current and previous commercial GUIDs; as static readonly
    /// fields they are read at run time rather than copied into callers.
    /// </summary>
    public static readonly System.Guid LICENSE_GUID_THIS_VERSION = LICENSE_GUID_V8_COMMERCIAL;
    public static readonly System.Guid LICENSE_GUID_PREV_VERSION = LICENSE_GUID_V7_COMMERCIAL;
  }
}
