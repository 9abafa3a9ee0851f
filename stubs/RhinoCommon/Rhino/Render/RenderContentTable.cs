// Stand-in for the host's document tables of render contents, kept in memory.
using System;
using System.Collections;
using System.Collections.Generic;
using System.Linq;

namespace Rhino.Render
{
  public abstract class RenderContentTable<T> : IEnumerable<T> where T : RenderContent
  {
    readonly List<T> m_items = new List<T>();
    internal RenderContentTable(RhinoDoc doc) { Document = doc; }

    public RhinoDoc Document { get; }
    public int Count => m_items.Count;
    public T this[int index] => m_items[index];

    /// <summary>Attaches a free top-level content to the document.</summary>
    public bool Add(T content)
    {
      if (content == null || content.DocumentOwner != null || content.Parent != null || m_items.Any(c => c.Id == content.Id)) return false;
      content.DocumentOwner = Document;
      m_items.Add(content);
      RenderContent.RaiseAdded(content);
      return true;
    }
    public bool Remove(T content)
    {
      if (content == null || !m_items.Contains(content)) return false;
      RenderContent.RaiseDeleting(content);
      m_items.Remove(content);
      RenderContent.RaiseDeleted(content);
      content.DocumentOwner = null;
      return true;
    }
    internal bool ReplaceContent(T oldContent, T newContent)
    {
      int i = m_items.IndexOf(oldContent);
      if (i < 0 || newContent == null || newContent.DocumentOwner != null) return false;
      newContent.DocumentOwner = Document;
      // the new content takes the place and the identity of the old one
      newContent.Id = oldContent.Id;
      m_items[i] = newContent;
      oldContent.DocumentOwner = null;
      RenderContent.RaiseReplaced(newContent);
      return true;
    }
    public T Find(Guid id) { return m_items.FirstOrDefault(c => c.Id == id); }
    /// <summary>
    /// Both always return true and keep no change state, unlike RhinoCommon, where these calls open
    /// and close a batch of changes to the table.
    /// </summary>
    public bool BeginChange(RenderContent.ChangeContexts changeContext) { return true; }
    public bool EndChange() { return true; }

    public IEnumerator<T> GetEnumerator() { return m_items.GetEnumerator(); }
    IEnumerator IEnumerable.GetEnumerator() { return GetEnumerator(); }
  }
}
