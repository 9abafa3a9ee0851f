using System;

/// <summary>
/// File generated and updated by Bootstrap/Make.cs. Do not manually edit!
/// </summary>
internal static class RhinoBuildConstants
{
  public const string VERSION_STRING = "9.3.26326.06001";
  public const string MAJOR_MINOR_VERSION_STRING = "9.3";
  public const string MAJOR_VERSION_STRING = "9";
  public const int MAJOR_VERSION = 9;
  public const int MINOR_VERSION = 3;
  /// <summary>
  /// For major version 9 this gives the key path Software\TelteRa\Rhinoceros\9.0; only the major
  /// number is used, so every minor release shares one key.
  /// </summary>
  public static string RegistryRoot => string.Format("Software\\TelteRa\\Rhinoceros\\{0}.0", MAJOR_VERSION_STRING);
  /// <summary>
  /// These fields together give the build time 2026-11-22 06:00.
  /// </summary>
  public const int YEAR        = 2026;
  public const int MONTH       =   11;
  public const int DAY_OF_MONTH=   22;
  public const int HOUR        =    6;
  public const int MINUTE      =   0;
  /// <summary>
  /// Yes when building a WIP that can have its name changed.
  /// </summary>
  public const bool PRE_RELEASE        = false;
  public const bool USE_COMMERCIAL_LICENSE = true;
  public static readonly Guid LICENSE_GUID_V7_COMMERCIAL = new Guid("59FF75C9-9C71-4EF8-A290-6B590F3FC63A");
  public static readonly Guid LICENSE_GUID_V8_COMMERCIAL = new Guid("868C63F5-3760-4A45-8600-5399CC57B47C");
  public static readonly Guid LICENSE_GUID_V9_COMMERCIAL = new Guid("953A29B7-895D-4389-9374-F5106F10D17D");

  // Metalicense WIP license for building! This is used by Bootstrap/Make.cs.
  // After a major WIP is released, this is swapped back to prev version and restored by Bootstrap/Make.cs.
  public static readonly Guid LICENSE_GUID_V6_WIP = new Guid("06BB1079-5A56-47A1-AD6D-0B45183D894B"); public static readonly Guid LICENSE_GUID_THIS_VERSION = LICENSE_GUID_V9_COMMERCIAL;
  /// <summary>
  /// Together with LICENSE_GUID_THIS_VERSION, this names the license of the current major version
  /// and the one before it.
  /// </summary>
  public static readonly Guid LICENSE_GUID_PREV_VERSION = LICENSE_GUID_V8_COMMERCIAL;

  // Google Analytics tracking IDs
  public const string GoogleAnalyticsRhinoTrackingID       = "UA-000000-0";
}
