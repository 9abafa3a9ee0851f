/*
 * Holds fixed build identity values: version text and numbers, build time parts, release and
 * licensing flags, a registry path and license GUIDs. Constants are copied into calling code when
 * it compiles, while the GUID fields and RegistryRoot are read at run time.
 */
using System;

internal static class RhinoBuildConstants
{
  public const string VERSION_STRING = "8.29.26063.11001";
  public const string MAJOR_MINOR_VERSION_STRING = "8.29";
  public const string MAJOR_VERSION_STRING = "8";
  public const int MAJOR_VERSION = 8;
  public const int MINOR_VERSION = 29;
  public const int YEAR = 2026;
  public const int MONTH = 3;
  public const int DAY_OF_MONTH = 4;
  public const int HOUR = 11;
  public const int MINUTE = 0;
  public const bool PRE_RELEASE = false;
  public const bool USE_COMMERCIAL_LICENSE = true;
  public const string GoogleAnalyticsRhinoTrackingID = "UA-000000-0";
  /// <summary>
  /// Rebuilt on each read from MAJOR_VERSION_STRING, so "8" yields a path ending in "\8.0".
  /// </summary>
  public static string RegistryRoot => $"Software\\TelteRa\\Rhinoceros\\{MAJOR_VERSION_STRING}.0";
  public static readonly Guid LICENSE_GUID_V7_COMMERCIAL = new Guid("59FF75C9-9C71-4EF8-A290-6B590F3FC63A");
  public static readonly Guid LICENSE_GUID_V8_COMMERCIAL = new Guid("868C63F5-3760-4A45-8600-5399CC57B47C");
  public static readonly Guid LICENSE_GUID_V6_WIP = new Guid("06BB1079-5A56-47A1-AD6D-0B45183D894B");
  /// <summary>
  /// Static field initializers run top to bottom, so these two aliases must stay below the GUID
  /// fields they copy, or they would get Guid.Empty.
  /// </summary>
  public static readonly Guid LICENSE_GUID_THIS_VERSION = LICENSE_GUID_V8_COMMERCIAL;
  public static readonly Guid LICENSE_GUID_PREV_VERSION = LICENSE_GUID_V7_COMMERCIAL;
}
