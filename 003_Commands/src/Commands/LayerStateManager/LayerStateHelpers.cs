/*
 * Reads and writes layer-state options, each stored per document as text in the document's string
 * table, with the plug-in's persistent settings (child "LayerStates") as fallback. Getters check
 * the document string first and use the plug-in setting when that string is missing or blank.
 * Setters always write the document string, update the plug-in setting only when the value they
 * would have read changes, and return whether it changed. It also builds an unused numbered
 * layer-state name and finds the active detail viewport of a page view.
 */
using System;

using Rhino;
using Rhino.DocObjects.Tables;
using Rhino.PlugIns;
using Rhino.UI;

namespace Commands.Commands.LayerStateManager
{
  static class LayerStateHelpers
  {
    static PlugIn PlugIn => CommandsPlugIn.Instance;

    /// <summary>
    /// The section name is the text of the plug-in id, so these keys sit under their own section in
    /// the document strings.
    /// </summary>
    static string Section => $"{PlugIn.Id}";

    static string Key => "LayerStates";

    public static bool GetBoolProperty(RhinoDoc doc, string property)
    {
      return GetSetting(doc, property, true);
    }

    public static RestoreLayerProperties GetLayerProperties(RhinoDoc doc, string property)
    {
      // A default of uint.MaxValue sets every bit, so every flag is on when nothing is stored.
      return (RestoreLayerProperties)GetSetting(doc, property, uint.MaxValue);
    }

    public static bool SetBoolProperty(RhinoDoc doc, string property, bool value)
    {
      bool result = false;
      // The old value may come from the plug-in settings when the document has no entry.
      bool old_value = GetSetting(doc, property, true);

      SaveSetting(doc, property, value);

      if (old_value != value)
      {
        // The plug-in setting changes only on a real change, so it holds the last chosen value and
        // is the default for documents without their own entry.
        PlugIn.Settings.AddChild(Key).SetBool(property, value);

        result = true;
      }

      return result;
    }

    public static bool SetLayerProperties(RhinoDoc doc, string property, RestoreLayerProperties value)
    {
      bool result = false;

      uint uintValue = (uint)value;
      uint old_value = GetSetting(doc, property, uint.MaxValue);

      SaveSetting(doc, property, uintValue);

      if (old_value != uintValue)
      {
        PlugIn.Settings.AddChild("LayerStates").SetUnsignedInteger(property, uintValue);

        result = true;
      }

      return result;
    }

    static bool GetSetting(RhinoDoc doc, string key, bool defaultValue)
    {
      // A null doc gives a null string here, so the plug-in setting is used.
      string str = doc?.Strings.GetValue(Section, key);

      if (String.IsNullOrWhiteSpace(str))
        return PlugIn.Settings.AddChild(Key).GetBool(key, defaultValue);

      // A non-blank string that fails to parse yields the default, not the plug-in setting.
      if (!bool.TryParse(str, out bool value))
        return defaultValue;

      return value;
    }

    static uint GetSetting(RhinoDoc doc, string key, uint defaultValue)
    {
      string str = doc?.Strings.GetValue(Section, key);

      if (String.IsNullOrWhiteSpace(str))
        return PlugIn.Settings.AddChild(Key).GetUnsignedInteger(key, defaultValue);

      if (!uint.TryParse(str, out var value))
        return defaultValue;

      return value;
    }

    static void SaveSetting<T>(RhinoDoc doc, string key, T value)
    {
      // Values are stored as their text form: a bool as True or False, which bool.TryParse reads
      // back, and layer properties as the digits of the uint they were cast to.
      doc?.Strings.SetString(Section, key, $"{value}");
    }

    public static string GetUnusedLayerStateName(RhinoDoc doc)
    {
      // With no document, this plain name is returned without a number.
      string name = Localization.LocalizeString("Layer State", 1614);

      if (doc is not null)
      {
        int num = 1;
        int count = doc.NamedLayerStates.Count;

        while (true)
        {
          // Numbers are two-digit and start at 01, so the first free name is "Layer State 01",
          // then "Layer State 02", and so on.
          name = string.Format(Localization.LocalizeString("Layer State {0}", 1615), num.ToString("D2"));

          int index = doc.NamedLayerStates.FindName(name);

          // An index outside 0 to count-1 counts as not found and ends the search.
          if (index < 0 || index >= count)
            break;

          num++;
        }
      }

      return name;
    }

    public static Guid ActiveViewportId(RhinoDoc doc)
    {
      var active_viewport_id = Guid.Empty;

      var view = doc?.Views.ActiveView;
      if (view is not null)
      {
        // Only page views have an active detail viewport id. Model views and a missing view give
        // Guid.Empty.
        if (view is Rhino.Display.RhinoPageView page)
        {
          active_viewport_id = page.ActiveViewportID;
        }
      }

      return active_viewport_id;
    }
  }
}
