/*
 * Holds build-wide constants: license identifiers for several product generations, the full
 * version string and its split numeric parts, build time fields, release flags, and a registry
 * path derived from the major version.
 */
using System;

internal static class RhinoBuildConstants
{
    public static readonly Guid LICENSE_GUID_V7_COMMERCIAL = new Guid("59FF75C9-9C71-4EF8-A290-6B590F3FC63A");
    public static readonly Guid LICENSE_GUID_V8_COMMERCIAL = new Guid("868C63F5-3760-4A45-8600-5399CC57B47C");
    public static readonly Guid LICENSE_GUID_V9_COMMERCIAL = new Guid("953A29B7-895D-4389-9374-F5106F10D17D");
    public static readonly Guid LICENSE_GUID_V6_WIP = new Guid("06BB1079-5A56-47A1-AD6D-0B45183D894B");
    /// <summary>
    /// This is the license guid of the current version of Rhino.
    /// </summary>
    public static readonly Guid LICENSE_GUID_THIS_VERSION = LICENSE_GUID_V9_COMMERCIAL;
    /// <summary>
    /// This is the license guid of the previous version of Rhino.
    /// </summary>
    public static readonly Guid LICENSE_GUID_PREV_VERSION = LICENSE_GUID_V8_COMMERCIAL;

    /// <summary>
    /// These version strings and integers are separate literals, so they must be edited together to
    /// stay consistent with each other.
    /// </summary>
    public const string VERSION_STRING = "9.3.26326.06001";
    public const string MAJOR_MINOR_VERSION_STRING = "9.3";
    public const string MAJOR_VERSION_STRING = "9";
    public const Int32 MAJOR_VERSION = 9;
    public const Int32 MINOR_VERSION = 3;
    public const Int32 YEAR = 2026;
    public const Int32 MONTH = 11;
    public const Int32 DAY_OF_MONTH = 22;
    public const Int32 HOUR = 6;
    public const Int32 MINUTE = 0;
    public const bool PRE_RELEASE = false;
    public const bool USE_COMMERCIAL_LICENSE = true;
    public const string GoogleAnalyticsRhinoTrackingID = "UA-000000-0";

    /// <summary>
    /// Built from MAJOR_VERSION with a fixed ".0" suffix, so with MAJOR_VERSION 9 the path ends in
    /// "\9.0" and every minor release shares one key.
    /// </summary>
    public static string RegistryRoot => $@"Software\TelteRa\Rhinoceros\{MAJOR_VERSION}.0";
}
