/*
 * Logging, registry and font helpers for the validation client. DebugLine writes to the Rhino
 * command line only while the Debug property is true. Log writes only when the stored Debug
 * setting starts with 1, y or t. Both feed SafeTrace, which writes to Rhino's debug log, the trace
 * listeners and the Windows event log. Registration strings are read from the current-user hive
 * first and then the local-machine hive, and they are written to both.
 */
using System;
using System.Diagnostics;
using Eto.Drawing;
using Microsoft.Win32;
using Rhino;
using Rhino.Runtime;

namespace ValidationClient.UI
{
  internal static class Util
  {
    public static bool Debug { get; set; } = false;

    /// <summary>How the program names itself to the accounts and entitlements services.</summary>
    public static TelteRa.RhinoAccounts.AppInfo AppInfo => new TelteRa.RhinoAccounts.AppInfo("Rhino", RhinoApp.Version.ToString());

    /// <summary>
    /// Sinks run in order and any exception ends the method silently. If creating the event source
    /// throws, the Rhino debug log already has the message but Trace and the event log do not.
    /// </summary>
    static void SafeTrace(string msg)
    {
      // don't allow the validation client to crash due to logging problems
      try
      {
        HostUtils.LogDebugEvent(msg);

        string cat = "Validation Client";
        if (!EventLog.SourceExists(cat))
          EventLog.CreateEventSource(cat, "TelteRa");

        System.Diagnostics.Trace.WriteLine(msg);
        EventLog.WriteEntry(cat, msg);
      }
      catch
      {
      }
    }
    public static void DebugLine(string s, params object[] args)
    {
      if (!Debug)
        return;
      string prefix = ">>> ";
      string space = "               ";
      // Pads each continuation line so a multi-line message lines up under the text after the ">>>
      // " prefix.
      s = s.Replace("\r\n", "\r\n" + space);

      // args is null only if a caller passes null explicitly; with no arguments it is an empty
      // array and string.Format still runs, so literal braces in s must be doubled.
      if (null != args)
      {
        RhinoApp.WriteLine(string.Format(prefix + s, args));
        SafeTrace(string.Format(prefix + s, args));
      }
      else
      {
        RhinoApp.WriteLine(prefix + s);
        SafeTrace(prefix + s);
      }
    }

    /// <summary>
    /// Writes to the debug log if the Debug setting is enabled
    /// </summary>
    public static void Log(string format, params object[] args)
    {
      string env = Settings.GetSetting("Debug");

      if (string.IsNullOrEmpty(env))
        return;

      env = env.ToLowerInvariant();
      // Only the first character counts after lowercasing: "Yes", "TRUE" and "1" enable logging,
      // while "0" and "no" do not.
      if (env[0] != '1' && env[0] != 'y' && env[0] != 't')
        return;

      string message = format;
      if (null != args)
        message = string.Format(format, args);

      SafeTrace(message);
    }

    public static string GetRegistryString(string valueName)
    {
      if (HostUtils.RunningOnOSX)
        return null;
      try
      {
        string regKey = "Software\\TelteRa\\Registration";
        RegistryKey key = Registry.CurrentUser.OpenSubKey(regKey);
        // An empty value in the user hive does not end the search; the machine hive is checked
        // next.
        if (null != key)
        {
          string data = key.GetValue(valueName) as string;
          if (!String.IsNullOrEmpty(data))
            return data;
        }
        key = Registry.LocalMachine.OpenSubKey(regKey);
        if (null != key)
        {
          string data = key.GetValue(valueName) as string;
          if (!String.IsNullOrEmpty(data))
            return data;
        }
      }
      catch
      {
      }
      return null;
    }

    /// <summary>
    /// Here value is the registry value name and data is what gets stored; empty data is never
    /// written. Each hive write is wrapped separately, so a failed machine-hive write does not stop
    /// the user-hive write.
    /// </summary>
    public static void SetRegistryString(string value, string data)
    {
      if (HostUtils.RunningOnOSX)
        return;
      if (String.IsNullOrEmpty(data))
        return;
      string regKey = "Software\\TelteRa\\Registration";
      try
      {
        RegistryKey key = Registry.LocalMachine.CreateSubKey(regKey);
        if (null != key)
        {
          key.SetValue(value, data);
          key.Close();
        }
      }
      catch
      {
      }
      try
      {
        RegistryKey key = Registry.CurrentUser.CreateSubKey(regKey);
        if (null != key)
        {
          key.SetValue(value, data);
          key.Close();
        }
      }
      catch
      {
      }
    }

    /// <summary>
    /// GDI+ keeps bold/italic and underline/strikeout as separate flags, and Eto splits them into
    /// style and decoration. SizeInPoints keeps the size right for fonts defined in pixels or other
    /// units.
    /// </summary>
    internal static Font ToEto(this System.Drawing.Font font)
    {
      FontStyle style = FontStyle.None;
      if (font.Bold)
        style |= FontStyle.Bold;
      if (font.Italic)
        style |= FontStyle.Italic;

      FontDecoration decoration = FontDecoration.None;
      if (font.Underline)
        decoration |= FontDecoration.Underline;
      if (font.Strikeout)
        decoration |= FontDecoration.Strikethrough;

      return new Font(font.FontFamily.Name, font.SizeInPoints, style, decoration);
    }
  }
}
