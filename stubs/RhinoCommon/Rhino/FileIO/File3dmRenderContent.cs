// Stand-in for a render content (material, environment or texture) kept in a model file: its id, name and XML.
using System;

namespace Rhino.FileIO
{
  public class File3dmRenderContent
  {
    readonly string m_xml;
    internal File3dmRenderContent(Guid id, string name, string kind, string xml) { Id = id; Name = name; Kind = kind; m_xml = xml; }
    public Guid Id { get; }
    public string Name { get; }
    /// <summary>material, environment or texture.</summary>
    public string Kind { get; }
    /// <summary>The content's XML (with or without its child contents: the stand-in keeps one text).</summary>
    public string XML(bool recursive) { return m_xml; }
  }
}
