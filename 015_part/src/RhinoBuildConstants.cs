/// <summary>Defines constant values and fields that are the same.</summary>
internal static class RhinoBuildConstants
{
  /// <summary>
  /// The version strings and the numeric fields below are separate literals, so a version change
  /// must update each of them by hand to keep them matching.
  /// </summary>
  public const string VERSION_STRING = "8.0.21012.12305";
  public const string MAJOR_MINOR_VERSION_STRING = "8.0";
  public const string MAJOR_VERSION_STRING = "8";
  /// <summary>
  /// RegistryRoot reads only this field, so changing it moves the registry key, while MINOR_VERSION
  /// has no effect there.
  /// </summary>
  public const int MAJOR_VERSION = 8;
  public const int MINOR_VERSION = 0;
  public const int YEAR = 2021;
  public const int MONTH = 1;
  public const int DAY_OF_MONTH = 12;
  public const int HOUR = 12;
  public const int MINUTE = 30;
  public const bool PRE_RELEASE = true;
  public const bool USE_COMMERCIAL_LICENSE = false;
  public const string GoogleAnalyticsRhinoTrackingID = "UA-000000-0";

  public static string RegistryRoot
  {
    // Builds only from MAJOR_VERSION, so the key always ends in ".0"; with MAJOR_VERSION 8 it is
    // "Software\TelteRa\Rhinoceros\8.0".
    get { return string.Format("Software\\TelteRa\\Rhinoceros\\{0}.0", RhinoBuildConstants.MAJOR_VERSION); }
  }

  public static readonly System.Guid LICENSE_GUID_V7_COMMERCIAL = new System.Guid("59FF75C9-9C71-4EF8-A290-6B590F3FC63A");
  public static readonly System.Guid LICENSE_GUID_V8_COMMERCIAL = new System.Guid("868C63F5-3760-4A45-8600-5399CC57B47C");
  public static readonly System.Guid LICENSE_GUID_V6_WIP = new System.Guid("06BB1079-5A56-47A1-AD6D-0B45183D894B");
  /// <summary>
  /// These aliases copy the V8 and V7 commercial GUIDs when the type initializes, and the V6 WIP
  /// GUID is used by neither.
  /// </summary>
  public static readonly System.Guid LICENSE_GUID_THIS_VERSION = LICENSE_GUID_V8_COMMERCIAL;
  public static readonly System.Guid LICENSE_GUID_PREV_VERSION = LICENSE_GUID_V7_COMMERCIAL;
}
