/*
 * Holds fixed build identity: version strings and numbers, build flags, a tracking ID, a registry
 * key path built from the major version, and license GUIDs, where the current and previous entries
 * alias the version 8 and version 7 commercial GUIDs.
 */
using System;

internal static class RhinoBuildConstants
{
    /// <summary>
    /// The version strings are separate literals, so changing MAJOR_VERSION or MINOR_VERSION does
    /// not update them; keep them in step.
    /// </summary>
    public const string VERSION_STRING = "8.35.26251.13001";
    public const string MAJOR_MINOR_VERSION_STRING = "8.35";
    public const string MAJOR_VERSION_STRING = "8";
#pragma warning disable CA1805
    public const Int32 MAJOR_VERSION = 8;
#pragma warning restore CA1805
    public const Int32 MINOR_VERSION = 35;
    public const Int32 YEAR = 2026;
    public const Int32 MONTH = 9;
    public const Int32 DAY_OF_MONTH = 8;
    public const Int32 HOUR = 13;
    public const Int32 MINUTE = 0;
    public const bool PRE_RELEASE = false;
    public const bool USE_COMMERCIAL_LICENSE = true;

    public const string GoogleAnalyticsRhinoTrackingID = "YOUR_GA_TRACKING_ID";

    public static System.String RegistryRoot
    {
        get
        {
            // Only the major version goes into the key, so every 8.x build shares
            // "Software\TelteRa\Rhinoceros\8.0".
            return System.String.Format("Software\\TelteRa\\Rhinoceros\\{0}.0", MAJOR_VERSION);
        }
    }

    public static readonly System.Guid LICENSE_GUID_V7_COMMERCIAL = new System.Guid("59FF75C9-9C71-4EF8-A290-6B590F3FC63A");
    public static readonly System.Guid LICENSE_GUID_V8_COMMERCIAL = new System.Guid("868C63F5-3760-4A45-8600-5399CC57B47C");
    public static readonly System.Guid LICENSE_GUID_V6_WIP = new System.Guid("06BB1079-5A56-47A1-AD6D-0B45183D894B");
    /// <summary>
    /// Static readonly fields initialise in textual order, so these aliases must stay below the
    /// GUIDs they copy or they would read Guid.Empty.
    /// </summary>
    public static readonly System.Guid LICENSE_GUID_THIS_VERSION = LICENSE_GUID_V8_COMMERCIAL;
    public static readonly System.Guid LICENSE_GUID_PREV_VERSION = LICENSE_GUID_V7_COMMERCIAL;
}
