// Stand-in for the host's toolbar file reader: reads the XML of a toolbar file (RUI) into a RuiFile.
// <rui id alias><name/><macros><macro id><script/><tooltip/><menu_text/></macro></macros>
// <toolbars><toolbar id><name/><item id text left right link separator><icon id/><dark_icon/></item></toolbar></toolbars>
// <menus><menu id><name/><item macro/></menu></menus><groups><group id visible><name/><toolbar id/></group></groups></rui>
using System;
using System.Collections.Generic;
using System.IO;
using System.Xml;
using Rhino.UI.Internal.TabPanels.IO.Structures;

namespace Rhino.UI.Internal.TabPanels.IO
{
  /// <summary>
  /// TryDeserialize opens the path and passes the stream to Read, which builds the RuiFile one
  /// section at a time. Macros go first into a dictionary keyed by id, so toolbar items and menu
  /// items can refer to them. Groups look up their toolbars in the file's list. A bad id becomes
  /// Guid.Empty, and a bad id or a missing reference adds a message to the shared result instead of
  /// throwing. IO, XML, access and base64 errors also become messages. When the result's IsSuccess
  /// is false, the file comes back null.
  /// </summary>
  public static class AssembledSerialization
  {
    public static SerializationResult TryDeserialize(string filePath, out RuiFile file)
    {
      var result = new SerializationResult();
      file = null;
      try
      {
        using (var stream = File.OpenRead(filePath))
          file = Read(stream, filePath, result);
      }
      catch (Exception e) when (e is IOException || e is XmlException || e is UnauthorizedAccessException || e is FormatException)
      {
        result.Messages.Add(e.Message);
      }
      if (!result.IsSuccess)
        file = null;
      return result;
    }

    internal static RuiFile Read(Stream stream, string filePath, SerializationResult result)
    {
      var xml = new XmlDocument();
      xml.Load(stream);
      var root = xml.DocumentElement;
      if (root == null || root.Name != "rui")
      {
        result.Messages.Add("'" + filePath + "' is not a toolbar file.");
        return null;
      }
      var file = new RuiFile(IdOf(root, "id", result), filePath)
      {
        Alias = root.GetAttribute("alias"),
        Name = Text(root, "name"),
      };
      if (string.IsNullOrEmpty(file.Alias))
        file.Alias = Path.GetFileNameWithoutExtension(filePath ?? string.Empty);

      var macros = new Dictionary<Guid, ToolbarMacro>();
      foreach (XmlElement e in root.SelectNodes("macros/macro"))
      {
        var macro = new ToolbarMacro(IdOf(e, "id", result))
        {
          Script = e.SelectSingleNode("script")?.InnerText ?? string.Empty,
          TooltipText = Text(e, "tooltip"),
          MenuText = Text(e, "menu_text"),
        };
        macros[macro.Id] = macro;
        file.Macros.Add(macro);
      }
      foreach (XmlElement e in root.SelectNodes("toolbars/toolbar"))
      {
        var toolbar = new NewToolBar(IdOf(e, "id", result)) { Name = Text(e, "name") };
        foreach (XmlElement i in e.SelectNodes("item"))
        {
          var item = new ToolbarItem(IdOf(i, "id", result))
          {
            Separator = i.GetAttribute("separator") == "true",
            Text = i.GetAttribute("text"),
            Left = MacroOf(i, "left", macros, result),
            Right = MacroOf(i, "right", macros, result),
            Link = new ToolbarLink(file, i.HasAttribute("link") ? IdOf(i, "link", result) : Guid.Empty),
          };
          var icon = i.SelectSingleNode("icon") as XmlElement;
          var light = icon?.InnerText;
          var dark = i.SelectSingleNode("dark_icon")?.InnerText;
          if (!string.IsNullOrEmpty(light))
            item.Icon = new ToolbarIcon(Convert.FromBase64String(light), string.IsNullOrEmpty(dark) ? null : Convert.FromBase64String(dark),
              Guid.TryParse(icon.GetAttribute("id"), out var iconId) ? iconId : Guid.Empty);
          toolbar.Items.Add(item);
        }
        file.Toolbars.Add(toolbar);
      }
      foreach (XmlElement e in root.SelectNodes("menus/menu"))
      {
        var menu = new RuiMenu(IdOf(e, "id", result)) { Name = Text(e, "name") };
        foreach (XmlElement i in e.SelectNodes("item"))
        {
          var macro = MacroOf(i, "macro", macros, result);
          if (macro != null)
            menu.Items.Add(macro);
        }
        file.Menus.Add(menu);
      }
      foreach (XmlElement e in root.SelectNodes("groups/group"))
      {
        var group = new RuiToolBarGroup(IdOf(e, "id", result)) { Name = Text(e, "name"), Visible = e.GetAttribute("visible") == "true" };
        foreach (XmlElement t in e.SelectNodes("toolbar"))
        {
          var id = IdOf(t, "id", result);
          var toolbar = file.Toolbars.Find(x => x.Id == id);
          if (toolbar == null)
            result.Messages.Add("<group> names toolbar " + id + ", which the file does not hold.");
          else
            group.ToolBars.Add(toolbar);
        }
        file.Groups.Add(group);
      }
      return file;
    }

    static LocalizedText Text(XmlElement parent, string name) { return new LocalizedText(parent.SelectSingleNode(name)?.InnerText); }

    static Guid IdOf(XmlElement e, string attribute, SerializationResult result)
    {
      if (Guid.TryParse(e.GetAttribute(attribute), out var id))
        return id;
      result.Messages.Add("<" + e.Name + "> has no valid '" + attribute + "' id.");
      return Guid.Empty;
    }

    static ToolbarMacro MacroOf(XmlElement e, string attribute, Dictionary<Guid, ToolbarMacro> macros, SerializationResult result)
    {
      if (!e.HasAttribute(attribute))
        return null;
      if (macros.TryGetValue(IdOf(e, attribute, result), out var macro))
        return macro;
      result.Messages.Add("<" + e.Name + "> names macro " + e.GetAttribute(attribute) + ", which the file does not hold.");
      return null;
    }
  }
}
