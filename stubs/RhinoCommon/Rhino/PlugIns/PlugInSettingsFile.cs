// Stand-in for the host's store of plug-in settings: one XML file a plug-in in the host's data
// folder ("Plug-ins/<name> (<id>)/settings.xml"), read when the plug-in's settings are first asked for and written
// when the host exits, after the plug-in's shutdown. Each value keeps its type; child settings
// (a command's) nest as elements of their own.
using System;
using System.ComponentModel;
using System.IO;
using System.Linq;
using System.Xml.Linq;

namespace Rhino.PlugIns
{
  static class PlugInSettingsFile
  {
    static string PathOf(PlugIn plugin)
    {
      var folder = string.Format("{0} ({1})", plugin.Name, plugin.Id);
      return Path.Combine(ApplicationSettings.FileSettings.GetDataFolder(true), "Plug-ins", folder, "settings.xml");
    }

    /// <summary>Fills the settings from the plug-in's file, when there is one.</summary>
    public static void Read(PlugIn plugin, PersistentSettings settings)
    {
      var path = PathOf(plugin);
      if (File.Exists(path)) Read(XElement.Load(path), settings);
    }

    static void Read(XElement element, PersistentSettings settings)
    {
      foreach (var entry in element.Elements("entry"))
      {
        var type = Type.GetType((string)entry.Attribute("type"));
        if (type == null) continue;
        settings.Settings[(string)entry.Attribute("key")] = type == typeof(string[])
          ? entry.Elements("item").Select(i => i.Value).ToArray()
          : TypeDescriptor.GetConverter(type).ConvertFromInvariantString(entry.Value);
      }
      foreach (var child in element.Elements("child"))
        Read(child, settings.AddChild((string)child.Attribute("key")));
    }

    /// <summary>Writes the settings to the plug-in's file; values no text can hold are left out.</summary>
    public static void Write(PlugIn plugin, PersistentSettings settings)
    {
      var path = PathOf(plugin);
      Directory.CreateDirectory(Path.GetDirectoryName(path));
      Write(settings, new XElement("settings")).Save(path);
    }

    static XElement Write(PersistentSettings settings, XElement element)
    {
      foreach (var pair in settings.Settings.Where(p => p.Value != null))
      {
        var type = pair.Value.GetType();
        var entry = new XElement("entry", new XAttribute("key", pair.Key), new XAttribute("type", type.AssemblyQualifiedName));
        if (pair.Value is string[] items) entry.Add(items.Select(i => new XElement("item", i)));
        else
        {
          var converter = TypeDescriptor.GetConverter(type);
          if (!converter.CanConvertTo(typeof(string)) || !converter.CanConvertFrom(typeof(string))) continue;
          entry.Value = converter.ConvertToInvariantString(pair.Value);
        }
        element.Add(entry);
      }
      foreach (var key in settings.ChildKeys)
        element.Add(Write(settings.GetChild(key), new XElement("child", new XAttribute("key", key))));
      return element;
    }
  }
}
