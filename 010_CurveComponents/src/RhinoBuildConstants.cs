/*
 * Holds compile-time build identity values: the version as full, major.minor and major strings
 * plus numeric parts, build timestamp fields, release and licensing flags, a tracking ID, a
 * registry root path and license GUIDs.
 */
using System;

internal static class RhinoBuildConstants
{
    public const string VERSION_STRING                               = "9.3.26326.06001";
    public const string MAJOR_MINOR_VERSION_STRING                   = "9.3";
    public const string MAJOR_VERSION_STRING                         = "9";

    public const int    MAJOR_VERSION                                = 9;
    public const int    MINOR_VERSION                                = 3;

    public const int    YEAR                                         = 2026;
    public const int    MONTH                                        = 11;
    public const int    DAY_OF_MONTH                                 = 22;
    public const int    HOUR                                         = 06;
    public const int    MINUTE                                       = 00;

    public const bool   PRE_RELEASE                                  = false;
    public const bool   USE_COMMERCIAL_LICENSE                       = true;
    public const string GoogleAnalyticsRhinoTrackingID               = "<google-analytics-tracking-id>";

    /// <summary>
    /// Built from MAJOR_VERSION, so with 9 the path ends in "\9.0".
    /// </summary>
    public static string RegistryRoot => string.Format(@"Software\TelteRa\Rhinoceros\{0}.0", MAJOR_VERSION);

    public static readonly Guid LICENSE_GUID_V7_COMMERCIAL           = new Guid("59FF75C9-9C71-4EF8-A290-6B590F3FC63A");
    public static readonly Guid LICENSE_GUID_V8_COMMERCIAL           = new Guid("868C63F5-3760-4A45-8600-5399CC57B47C");
    public static readonly Guid LICENSE_GUID_V9_COMMERCIAL           = new Guid("953A29B7-895D-4389-9374-F5106F10D17D");
    public static readonly Guid LICENSE_GUID_V6_WIP                  = new Guid("06BB1079-5A56-47A1-AD6D-0B45183D894B");
    /// <summary>
    /// Aliases let callers refer to the current and preceding commercial license without naming a
    /// version; with the values shown they resolve to the V9 and V8 GUIDs.
    /// </summary>
    public static readonly Guid LICENSE_GUID_THIS_VERSION            = LICENSE_GUID_V9_COMMERCIAL;
    public static readonly Guid LICENSE_GUID_PREV_VERSION            = LICENSE_GUID_V8_COMMERCIAL;
}
