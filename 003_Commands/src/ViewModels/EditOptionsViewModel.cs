using System;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;
using Eto.Forms;
using Rhino;
using Rhino.PlugIns;
using Rhino.UI;

namespace Commands.ViewModels
{
  /// <summary>
  /// The Advanced options page's model: every stored setting of the application and of the
  /// plug-ins, by its path (owner, then the setting's sections and key), with its value as text; a
  /// value typed in is read back in the setting's type and stored.
  /// </summary>
  class EditOptionsViewModel : ViewModel
  {
    /// <summary>One stored setting and its value as text.</summary>
    public class SettingValue : ViewModel
    {
      readonly PersistentSettings m_settings;
      string m_value;

      public SettingValue(string owner, string path, PersistentSettings settings, string key, Type type, string value)
      {
        Owner = owner;
        Key = string.IsNullOrEmpty(path) ? key : path + "." + key;
        m_settings = settings;
        SettingKey = key;
        Type = type;
        m_value = value;
        DefaultValue = settings != null && settings.TryGetDefault(key, out var defaultValue) ? defaultValue : null;
      }

      /// <summary>
      /// A copy of a setting apart from its store (a preview): a value set on the copy is checked
      /// against the setting's type and kept by the copy only.
      /// </summary>
      public SettingValue(SettingValue setting)
        : this(setting.Owner, null, null, setting.SettingKey, setting.Type, setting.m_value)
      {
        Key = setting.Key;
        DefaultValue = setting.DefaultValue;
      }

      /// <summary>The application or plug-in the setting belongs to.</summary>
      public string Owner { get; }
      /// <summary>The setting's sections and key, separated by dots.</summary>
      public string Key { get; }
      public string SettingKey { get; }
      public Type Type { get; }
      /// <summary>The value the setting has until one is set, as text; null when it has none.</summary>
      public string DefaultValue { get; }
      public bool IsEnumType => Type.IsEnum;
      public bool IsColorType => Type == typeof(System.Drawing.Color) || Type == typeof(Eto.Drawing.Color);
      public bool IsNumber => Type == typeof(int) || Type == typeof(uint) || Type == typeof(long) || Type == typeof(ulong)
        || Type == typeof(double) || Type == typeof(float) || Type == typeof(decimal);
      /// <summary>A text setting that names a folder (its key ends in Folder or Directory).</summary>
      public bool IsDirectory => Type == typeof(string)
        && (SettingKey.EndsWith("Folder", StringComparison.OrdinalIgnoreCase) || SettingKey.EndsWith("Directory", StringComparison.OrdinalIgnoreCase));

      /// <summary>The value as text; a text that does not read as the setting's type is refused.</summary>
      public string Value
      {
        get => m_value;
        set
        {
          if (value == m_value)
            return;
          if (!Store(value))
          {
            RaiseInvalidPropertyValue();
            return;
          }
          m_value = value;
          RaisePropertyChanged();
        }
      }

      bool Store(string text)
      {
        var culture = CultureInfo.InvariantCulture;
        if (Type == typeof(bool) && bool.TryParse(text, out var b)) m_settings?.SetBool(SettingKey, b);
        else if (Type == typeof(int) && int.TryParse(text, NumberStyles.Integer, culture, out var i)) m_settings?.SetInteger(SettingKey, i);
        else if (Type == typeof(double) && double.TryParse(text, NumberStyles.Float, culture, out var d)) m_settings?.SetDouble(SettingKey, d);
        else if (Type == typeof(Guid) && Guid.TryParse(text, out var g)) m_settings?.SetGuid(SettingKey, g);
        else if (Type == typeof(string[])) m_settings?.SetStringList(SettingKey, (text ?? string.Empty).Split(new[] { ';' }, StringSplitOptions.RemoveEmptyEntries));
        else if (Type == typeof(string)) m_settings?.SetString(SettingKey, text ?? string.Empty);
        else return false;
        return true;
      }
    }

    readonly List<SettingValue> m_settings = new List<SettingValue>();
    string m_search = string.Empty;
    bool m_built;

    public EditOptionsViewModel()
    {
      Settings = new FilterCollection<SettingValue> { Filter = Matches };
    }

    /// <summary>The settings whose path or value holds the search text.</summary>
    public FilterCollection<SettingValue> Settings { get; }

    public string SearchText
    {
      get => m_search;
      set
      {
        if (SetProperty(value ?? string.Empty, ref m_search))
          Settings.Refresh();
      }
    }

    bool Matches(SettingValue setting)
    {
      return string.IsNullOrEmpty(m_search)
        || setting.Key.IndexOf(m_search, StringComparison.OrdinalIgnoreCase) >= 0
        || (setting.Value ?? string.Empty).IndexOf(m_search, StringComparison.OrdinalIgnoreCase) >= 0;
    }

    /// <summary>Reads every setting of the application and of the loaded plug-ins again.</summary>
    public void BuildSettingsDictionary()
    {
      m_settings.Clear();
      Collect("Rhino", string.Empty, PersistentSettings.RhinoAppSettings);
      foreach (var plugin in PlugIn.GetInstalledPlugIns().OrderBy(p => p.Value, StringComparer.OrdinalIgnoreCase))
      {
        var found = PlugIn.Find(plugin.Key);
        if (found != null)
          Collect(plugin.Value, string.Empty, found.Settings);
      }
      Settings.Clear();
      Settings.AddRange(m_settings);
      m_built = true;
    }

    void Collect(string owner, string path, PersistentSettings settings)
    {
      foreach (var key in settings.Keys.OrderBy(k => k, StringComparer.OrdinalIgnoreCase).ToList())
      {
        if (TryRead(settings, key, out var type, out var value))
          m_settings.Add(new SettingValue(owner, path, settings, key, type, value));
      }
      foreach (var child in settings.ChildKeys.OrderBy(k => k, StringComparer.OrdinalIgnoreCase).ToList())
        Collect(owner, string.IsNullOrEmpty(path) ? child : path + "." + child, settings.GetChild(child));
    }

    /// <summary>
    /// The stored value as text, and the type the text reads as (the host keeps settings as text,
    /// so a yes/no, whole number, number or id reads as such); false for a value the page does not edit.
    /// </summary>
    static bool TryRead(PersistentSettings settings, string key, out Type type, out string value)
    {
      var culture = CultureInfo.InvariantCulture;
      type = null;
      value = null;
      if (settings.TryGetStringList(key, out var list)) { type = typeof(string[]); value = string.Join(";", list ?? new string[0]); }
      else if (settings.TryGetString(key, out var text) || (settings.TryGetGuid(key, out var id) && (text = id.ToString()) != null))
      {
        value = text ?? string.Empty;
        type = bool.TryParse(value, out _) ? typeof(bool)
          : int.TryParse(value, NumberStyles.Integer, culture, out _) ? typeof(int)
          : double.TryParse(value, NumberStyles.Float, culture, out _) ? typeof(double)
          : Guid.TryParse(value, out _) ? typeof(Guid)
          : typeof(string);
      }
      return type != null;
    }

    /// <summary>Writes every setting to the command line, by owner.</summary>
    public void DumpSettings()
    {
      foreach (var owner in m_settings.GroupBy(s => s.Owner))
      {
        RhinoApp.WriteLine(owner.Key);
        foreach (var setting in owner)
          RhinoApp.WriteLine("  {0} = {1}", setting.Key, setting.Value);
      }
    }

    /// <summary>The page reads the settings when it is first shown.</summary>
    public bool OnActivate(bool active)
    {
      if (active && !m_built)
        BuildSettingsDictionary();
      return true;
    }
  }
}
