// Stand-in for the host's native options manager: writes the application settings to an options
// file (an .ini of one [section] per options section, key=value per setting) and reads chosen
// sections back; also the reset flag of the commands' settings the host reads when it next starts.
using System;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Reflection;
using Rhino.ApplicationSettings;
using Rhino.Runtime.InteropWrappers;

internal static partial class UnsafeNativeMethods
{
  const string OptionsHeaderSection = "Options";

  /// <summary>The settings classes whose properties make up each section; sections not listed hold no settings here.</summary>
  static readonly Dictionary<ImportOptionsSections, Type> s_options_sections = new Dictionary<ImportOptionsSections, Type>
  {
    { ImportOptionsSections.Appearance, typeof(AppearanceSettings) },
    { ImportOptionsSections.ChooseOneObject, typeof(ChooseOneObjectSettings) },
    { ImportOptionsSections.File, typeof(FileSettings) },
    { ImportOptionsSections.General, typeof(GeneralSettings) },
    { ImportOptionsSections.ModelingAids, typeof(ModelAidSettings) },
    { ImportOptionsSections.NeverRepeat, typeof(NeverRepeatList) },
    { ImportOptionsSections.SmartTrack, typeof(SmartTrackSettings) },
    { ImportOptionsSections.View, typeof(ViewSettings) },
  };

  static IEnumerable<PropertyInfo> OptionsProperties(Type type)
  {
    return type.GetProperties(BindingFlags.Public | BindingFlags.Static)
      .Where(p => p.CanRead && p.CanWrite && p.GetSetMethod() != null && p.GetIndexParameters().Length == 0)
      .Where(p => p.PropertyType.IsPrimitive || p.PropertyType.IsEnum || p.PropertyType == typeof(string) || p.PropertyType == typeof(System.Drawing.Color));
  }

  static string OptionsValueToString(object value)
  {
    if (value is System.Drawing.Color c) return c.ToArgb().ToString(CultureInfo.InvariantCulture);
    return Convert.ToString(value, CultureInfo.InvariantCulture) ?? string.Empty;
  }

  static object OptionsValueFromString(Type type, string text)
  {
    if (type == typeof(string)) return text;
    if (type.IsEnum) return Enum.Parse(type, text);
    if (type == typeof(System.Drawing.Color)) return System.Drawing.Color.FromArgb(int.Parse(text, CultureInfo.InvariantCulture));
    return Convert.ChangeType(text, type, CultureInfo.InvariantCulture);
  }

  /// <summary>Writes every section of the settings to the file; 0 on success, else the failure result (2).</summary>
  internal static int OptionsManager_Export(string filename, bool bGUI)
  {
    try
    {
      using (var writer = new StreamWriter(filename, false))
      {
        writer.WriteLine("[" + OptionsHeaderSection + "]");
        writer.WriteLine("Application=" + typeof(UnsafeNativeMethods).Assembly.GetName().Name);
        writer.WriteLine("Version=" + Rhino.RhinoApp.Version);
        writer.WriteLine("Comment=");
        writer.WriteLine("Id=" + Guid.NewGuid());
        foreach (ImportOptionsSections section in Enum.GetValues(typeof(ImportOptionsSections)))
        {
          if (section == ImportOptionsSections.num_options_sections) continue;
          writer.WriteLine("[" + section + "]");
          if (!s_options_sections.TryGetValue(section, out var type)) continue;
          foreach (var property in OptionsProperties(type))
            writer.WriteLine(property.Name + "=" + OptionsValueToString(property.GetValue(null)));
          if (type == typeof(NeverRepeatList))
            writer.WriteLine("CommandNames=" + string.Join(";", NeverRepeatList.CommandNames()));
        }
      }
      return 0;
    }
    catch (Exception e) when (e is IOException || e is UnauthorizedAccessException || e is ArgumentException || e is NotSupportedException)
    {
      return 2;
    }
  }

  static Dictionary<string, Dictionary<string, string>> ReadOptionsFile(string filename)
  {
    var sections = new Dictionary<string, Dictionary<string, string>>(StringComparer.OrdinalIgnoreCase);
    Dictionary<string, string> current = null;
    foreach (var raw in File.ReadAllLines(filename))
    {
      var line = raw.Trim();
      if (line.Length == 0 || line[0] == ';') continue;
      if (line[0] == '[' && line[line.Length - 1] == ']')
      {
        var name = line.Substring(1, line.Length - 2);
        if (!sections.TryGetValue(name, out current))
          sections[name] = current = new Dictionary<string, string>(StringComparer.OrdinalIgnoreCase);
        continue;
      }
      var eq = line.IndexOf('=');
      if (current == null || eq <= 0) continue;
      current[line.Substring(0, eq).Trim()] = line.Substring(eq + 1);
    }
    return sections;
  }

  /// <summary>Reads the file's header into the strings; false when the file is not an options file.</summary>
  internal static bool OptionsManager_ImportHeader(string filename, bool modal, IntPtr pDb, IntPtr pApp, IntPtr pVersion, IntPtr pComment, IntPtr pGuid, ref Guid settingsId)
  {
    Dictionary<string, Dictionary<string, string>> sections;
    try { sections = ReadOptionsFile(filename); }
    catch (Exception e) when (e is IOException || e is UnauthorizedAccessException || e is ArgumentException || e is NotSupportedException) { return false; }
    if (!sections.TryGetValue(OptionsHeaderSection, out var header) || !header.TryGetValue("Application", out var app))
      return false;
    header.TryGetValue("Version", out var version);
    header.TryGetValue("Comment", out var comment);
    header.TryGetValue("Id", out var id);
    StringWrapper.SetStringOnPointer(pDb, filename);
    StringWrapper.SetStringOnPointer(pApp, app);
    StringWrapper.SetStringOnPointer(pVersion, version);
    StringWrapper.SetStringOnPointer(pComment, comment);
    StringWrapper.SetStringOnPointer(pGuid, id);
    Guid.TryParse(id, out settingsId);
    return true;
  }

  /// <summary>Sets the settings of the chosen sections (by number) from the file; values that do not read are left as they are.</summary>
  internal static void OptionsManager_Import(uint docSerialNumber, string filename, bool modal, int[] sections, int count)
  {
    var file = ReadOptionsFile(filename);
    for (int i = 0; i < count && i < sections.Length; i++)
    {
      var section = (ImportOptionsSections)sections[i];
      if (!s_options_sections.TryGetValue(section, out var type) || !file.TryGetValue(section.ToString(), out var values))
        continue;
      foreach (var property in OptionsProperties(type))
      {
        if (!values.TryGetValue(property.Name, out var text)) continue;
        try { property.SetValue(null, OptionsValueFromString(property.PropertyType, text)); }
        catch (Exception e) when (e is FormatException || e is ArgumentException || e is InvalidCastException || e is OverflowException) { }
      }
      if (type == typeof(NeverRepeatList) && values.TryGetValue("CommandNames", out var names))
        NeverRepeatList.SetList(names.Split(new[] { ';' }, StringSplitOptions.RemoveEmptyEntries));
    }
  }

  /// <summary>Set when the commands' settings are to be reset at the next start.</summary>
  internal static bool ResetCommandsSettingsFlag { get; private set; }
  internal static void CRhCommandsCallbacks_SetResetSettings(bool reset) { ResetCommandsSettingsFlag = reset; }

  /// <summary>The settings are kept in memory here, with no settings file (a Mac host keeps a plist): false.</summary>
  internal static bool RHC_PathToSettingsPlist(IntPtr pString) { return false; }
}
