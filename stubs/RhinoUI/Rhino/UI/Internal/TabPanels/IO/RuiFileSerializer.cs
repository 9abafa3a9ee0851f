// Stand-in for the host's toolbar file writer: writes a RuiFile as the XML AssembledSerialization reads.
using System;
using System.IO;
using System.Xml;
using Rhino.UI.Internal.TabPanels.IO.Structures;

namespace Rhino.UI.Internal.TabPanels.IO
{
  /// <summary>
  /// Writes the RuiFile as indented XML in the element layout that AssembledSerialization reads.
  /// Menus name their macros by id, and groups name their toolbars by id. TrySerialize writes to
  /// the file's own path and returns false on IO or access errors. Write(path) creates or truncates
  /// the file and lets errors throw. Empty item attributes are left out. A group's visible
  /// attribute is written only when it is true, and the reader treats a missing one as false.
  /// </summary>
  public class RuiFileSerializer
  {
    readonly RuiFile m_file;
    public RuiFileSerializer(RuiFile file) { m_file = file; }

    /// <summary>Writes the file to its own path; false when it has none or writing fails.</summary>
    public bool TrySerialize()
    {
      if (m_file == null || string.IsNullOrEmpty(m_file.FilePath))
        return false;
      try
      {
        Write(m_file.FilePath);
        return true;
      }
      catch (Exception e) when (e is IOException || e is UnauthorizedAccessException)
      {
        return false;
      }
    }

    /// <summary>Writes the file to the path; throws when it can't.</summary>
    public void Write(string path)
    {
      using (var stream = new FileStream(path, FileMode.Create, FileAccess.Write))
        Write(stream);
    }

    public void Write(Stream stream)
    {
      var settings = new XmlWriterSettings { Indent = true };
      using (var xml = XmlWriter.Create(stream, settings))
      {
        xml.WriteStartElement("rui");
        xml.WriteAttributeString("id", m_file.Id.ToString());
        xml.WriteAttributeString("alias", m_file.Alias ?? string.Empty);
        xml.WriteElementString("name", m_file.Name.GetText());
        xml.WriteStartElement("macros");
        foreach (var macro in m_file.Macros)
        {
          xml.WriteStartElement("macro");
          xml.WriteAttributeString("id", macro.Id.ToString());
          xml.WriteElementString("script", macro.Script ?? string.Empty);
          xml.WriteElementString("tooltip", macro.TooltipText.GetText());
          xml.WriteElementString("menu_text", macro.MenuText.GetText());
          xml.WriteEndElement();
        }
        xml.WriteEndElement();
        xml.WriteStartElement("toolbars");
        foreach (var toolbar in m_file.Toolbars)
        {
          xml.WriteStartElement("toolbar");
          xml.WriteAttributeString("id", toolbar.Id.ToString());
          xml.WriteElementString("name", toolbar.Name.GetText());
          foreach (var item in toolbar.Items)
            WriteItem(xml, item);
          xml.WriteEndElement();
        }
        xml.WriteEndElement();
        xml.WriteStartElement("menus");
        foreach (var menu in m_file.Menus)
        {
          xml.WriteStartElement("menu");
          xml.WriteAttributeString("id", menu.Id.ToString());
          xml.WriteElementString("name", menu.Name.GetText());
          foreach (var macro in menu.Items)
          {
            xml.WriteStartElement("item");
            xml.WriteAttributeString("macro", macro.Id.ToString());
            xml.WriteEndElement();
          }
          xml.WriteEndElement();
        }
        xml.WriteEndElement();
        xml.WriteStartElement("groups");
        foreach (var group in m_file.Groups)
        {
          xml.WriteStartElement("group");
          xml.WriteAttributeString("id", group.Id.ToString());
          if (group.Visible)
            xml.WriteAttributeString("visible", "true");
          xml.WriteElementString("name", group.Name.GetText());
          foreach (var toolbar in group.ToolBars)
          {
            xml.WriteStartElement("toolbar");
            xml.WriteAttributeString("id", toolbar.Id.ToString());
            xml.WriteEndElement();
          }
          xml.WriteEndElement();
        }
        xml.WriteEndElement();
        xml.WriteEndElement();
      }
    }

    static void WriteItem(XmlWriter xml, ToolbarItem item)
    {
      xml.WriteStartElement("item");
      xml.WriteAttributeString("id", item.Id.ToString());
      if (item.IsSeparator())
        xml.WriteAttributeString("separator", "true");
      if (!string.IsNullOrEmpty(item.Text))
        xml.WriteAttributeString("text", item.Text);
      if (item.Left != null)
        xml.WriteAttributeString("left", item.Left.Id.ToString());
      if (item.Right != null)
        xml.WriteAttributeString("right", item.Right.Id.ToString());
      if (!item.Link.IsEmpty())
        xml.WriteAttributeString("link", item.Link.Id.ToString());
      if (item.Icon?.Light != null)
      {
        xml.WriteStartElement("icon");
        if (item.Icon.Id != Guid.Empty)
          xml.WriteAttributeString("id", item.Icon.Id.ToString());
        xml.WriteString(Convert.ToBase64String(item.Icon.Light));
        xml.WriteEndElement();
      }
      if (item.Icon?.Dark != null)
        xml.WriteElementString("dark_icon", Convert.ToBase64String(item.Icon.Dark));
      xml.WriteEndElement();
    }
  }
}
