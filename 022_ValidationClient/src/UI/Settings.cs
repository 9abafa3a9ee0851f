/*
 * Stores string settings for the validation client. On Windows they go in a per-user registry key;
 * elsewhere they go through RhinoAppSettings. GetSetting and DeleteSetting swallow every
 * exception, and SaveSetting swallows errors from SetValue. GetSetting returns null for a missing
 * key, a missing value or any failure.
 */
using Microsoft.Win32;
using Rhino.Runtime;
using Rhino;

namespace ValidationClient.UI
{
  public static class Settings
  {
    static readonly string SettingsRegistryKey =
      "Software\\TelteRa\\Rhinoceros\\9.0\\LicenseValidation";

    /// <summary>
    /// Saves a string or key value setting
    /// </summary>
    public static void SaveSetting(string name, string value)
    {
      if (!HostUtils.RunningOnWindows)
      {
        RhinoAppSettings.SetString(name, value);
        return;
      }
      using (RegistryKey licenseKey = Registry.CurrentUser.CreateSubKey(SettingsRegistryKey))
      {
        try
        {
          licenseKey?.SetValue(name, value);
        }
        catch
        {
        }
      }
    }

    /// <summary>
    /// Deletes a settings value.
    /// </summary>
    public static void DeleteSetting(string name)
    {
      try
      {
        if (!HostUtils.RunningOnWindows)
        {
          // Off Windows, storing null stands in for deleting the value.
          RhinoAppSettings.SetString(name, null);
          return;
        }

        // CreateSubKey opens the key, creating it if it is missing, so a delete on a fresh machine
        // still has a key to work with.
        using (RegistryKey licenseKey = Registry.CurrentUser.CreateSubKey(SettingsRegistryKey))
        {
          if (licenseKey == null) return;

          try
          {
            licenseKey.DeleteValue(name);
          }
          catch
          {
          }
        }
      }
      catch
      {
      }
    }

    /// <summary>
    /// Retrieves a settings string value.
    /// </summary>
    public static string GetSetting(string name)
    {
      try
      {
        if (!HostUtils.RunningOnWindows)
        {
          return RhinoAppSettings.GetString(name, null);
        }

        using (RegistryKey licenseKey = Registry.CurrentUser.OpenSubKey(SettingsRegistryKey))
        {
          // A value that is not a string makes the cast throw, and the catch turns that into null.
          return (string)(licenseKey?.GetValue(name));
        }
      }
      catch
      {
        return null;
      }
    }
  }
}
