/*
 * Loads an XML documentation file once into a dictionary of raw member elements keyed by their
 * name attribute, then answers per-type questions from it. The public overloads take a reflection
 * Type or a Cecil TypeDefinition and build a "T:" key from its name. The stored fragment is parsed
 * again to find either an exclude element or the first summary element. Summaries are flattened
 * into trimmed text lines by a recursive walk.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Text.RegularExpressions;
using System.Xml;
using System.Xml.XPath;
using Mono.Cecil;
using Mono.Cecil.Rocks;

namespace Rhino.Runtime.Code.Editing
{
  /// <summary>
  /// A helper class for extracting class summaries from an assembly's xml file
  /// </summary>
  /// <seealso cref="System.Xml.XmlReader" />
  public class AssemblySummaryReader
  {
    /// <summary>
    /// Each value is the whole member element with its children; if a name repeats, the last one
    /// read wins.
    /// </summary>
    protected readonly Dictionary<string, string> m_docMembers = new Dictionary<string, string>();

    public AssemblySummaryReader(string xmlPath)
    {
      // FileShare.ReadWrite lets the file open even while another process has it open for writing.
      using (var stream = new FileStream(xmlPath, FileMode.Open, FileAccess.Read, FileShare.ReadWrite))
      using (var reader = XmlTextReader.Create(stream))
      {
        while (reader.Read())
        {
          if (reader.NodeType == XmlNodeType.Element && reader.Name == "member")
          {
            var key = reader["name"]; // eg: T:Rhino.Geometry.OffsetCurveHandlingFlags
            m_docMembers[key] = reader.ReadOuterXml();
          }
        }
      }
    }


    /// <summary>
    /// Tries to find the documentation for a type to see if it is to be excluded
    /// </summary>
    public bool TryCheckExcluded(Type type, out bool excluded)
    {
      return TryCheckExcluded(GetTypeKey(type.FullName), out excluded);
    }

    /// <summary>
    /// Tries to find the documentation for a type to see if it is to be excluded
    /// </summary>
    public bool TryCheckExcluded(TypeDefinition type, out bool excluded)
    {
      // Set first so excluded is defined when no name is obtained and the lookup is skipped.
      excluded = false;
      return
        type.TryGetName(out var name) &&
        TryCheckExcluded(GetTypeKey(name), out excluded);
    }

    /// <summary>
    /// Tries to find the summary documentation for a type
    /// </summary>
    public bool TryGetSummary(Type type, out string summary)
    {
      return TryGetSummary(GetTypeKey(type.FullName), out summary);
    }
 
    /// <summary>
    /// Tries to find the summary documentation for a type
    /// </summary>
    public bool TryGetSummary(TypeDefinition type, out string summary)
    {
      summary = null;
      return
        type.TryGetName(out var name) &&
        TryGetSummary(GetTypeKey(name), out summary);
    }

    private bool TryCheckExcluded(string key, out bool excluded)
    {
      // The result is true only when an exclude element is found, so a documented member without
      // one returns false just like an undocumented member.
      excluded = false;
      if (TryGetXML(key, out string xml))
      {
        using (var reader = XmlTextReader.Create(new StringReader(xml)))
        {
          while (reader.Read())
          {
            if (reader.NodeType == XmlNodeType.Element && reader.Name == "exclude")
            {
              excluded = true;
              return true;
            }
          }
        }
      }
      return false;
    }
    
    private bool TryGetSummary(string key, out string summary)
    {
      summary = null;

      if (TryGetXML(key, out string xml))
      {
        using (var reader = XmlTextReader.Create(new StringReader(xml)))
        {
          while (reader.Read())
          {
            if (reader.NodeType == XmlNodeType.Element && reader.Name == "summary")
            {
              // Only the first summary element in the member is used.
              summary = RenderText(reader.ReadOuterXml());

              return true;
            }
          }
        }
      }

      return false;
    }

    private bool TryGetXML(string key, out string xml)
    {
      return m_docMembers.TryGetValue(key, out xml);
    }

    private static string RenderText(string xml)
    {
      string str = string.Empty;

      var xmlDocument = new XmlDocument();
      xmlDocument.LoadXml(xml);

      // FirstChild is the fragment's root element; node types other than elements and text yield
      // empty strings and are dropped.
      foreach (var node in xmlDocument.FirstChild.ChildNodes.OfType<XmlNode>())
      {
        string text = string.Empty;
        switch (node.NodeType)
        {
          case XmlNodeType.Element:
            text = RenderText(node.OuterXml);
            break;
          case XmlNodeType.Text:
            text = GetCleanString(node.InnerText);
            break;
        }

        if (!string.IsNullOrEmpty(text))
        {
          // Example: "<summary>Gets <see cref='X'/> value.</summary>" gives "Gets", a newline,
          // "value." and a newline, because the childless see element renders as empty.
          str += text.Trim() + Environment.NewLine;
        }
      }

      return str;
    }

    private static string GetCleanString(string text)
    {
      text = text.Replace("///", string.Empty);

      // Runs of whitespace, including line breaks, become one space.
      text = Regex.Replace(text, @"\s+", " ");
      return text;
    }

    private static string GetTypeKey(string type)
    {
      return "T:" + GetBaseKey(type);
    }

    private static string GetBaseKey(string type)
    {
      // The greedy match removes everything from the first '[' to the last ']', so
      // "List`1[[System.Int32]]" becomes "List`1". '+' becomes '.', so "A.B+C" becomes "A.B.C".
      return Regex.Replace(type, @"\[.*\]", string.Empty).Replace('+', '.');
    }
  }
}
