/*
 * Collects fixed build metadata: version text and numbers, build timestamp parts, release and
 * licensing flags, license identifiers, and a registry path built from the major version.
 */
namespace RhinoCodeEditor;

internal static class RhinoBuildConstants
{
  public const string VERSION_STRING = "8.37.26307.15001";
  public const string MAJOR_MINOR_VERSION_STRING = "8.37";
  public const string MAJOR_VERSION_STRING = "8";
  public const int MAJOR_VERSION             = 8;
  public const int MINOR_VERSION             = 37;
  public const int YEAR = 2026;
  public const int MONTH = 11;
  public const int DAY_OF_MONTH = 3;
  public const int HOUR = 15;
  public const int MINUTE = 0;
  public const bool PRE_RELEASE = false;
  public const bool USE_COMMERCIAL_LICENSE = true;
  /// <summary>
  /// Guid values cannot be C# constants, so they are static readonly fields.
  /// </summary>
  public static readonly System.Guid LICENSE_GUID_V7_COMMERCIAL = new System.Guid("59FF75C9-9C71-4EF8-A290-6B590F3FC63A");
  public static readonly System.Guid LICENSE_GUID_V8_COMMERCIAL = new System.Guid("868C63F5-3760-4A45-8600-5399CC57B47C");
  public static readonly System.Guid LICENSE_GUID_V6_WIP = new System.Guid("06BB1079-5A56-47A1-AD6D-0B45183D894B");
  /// <summary>
  /// These two fields alias the identifiers above and choose the current and previous version pair.
  /// </summary>
  public static readonly System.Guid LICENSE_GUID_THIS_VERSION = LICENSE_GUID_V8_COMMERCIAL;
  public static readonly System.Guid LICENSE_GUID_PREV_VERSION = LICENSE_GUID_V7_COMMERCIAL;

  /// <summary>
  /// The verbatim string keeps backslashes literal, and MAJOR_VERSION 8 gives a path ending in 8.0.
  /// </summary>
  public static string RegistryRoot => $@"Software\TelteRa\Rhinoceros\{MAJOR_VERSION}.0";

  public const string GoogleAnalyticsRhinoTrackingID = "UA-000000-00";
}
