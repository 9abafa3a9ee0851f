// Stand-in for the host's named view table, kept in memory.
using System;
using System.Collections;
using System.Collections.Generic;
using System.Linq;

namespace Rhino.DocObjects.Tables
{
  public sealed class NamedViewTable : IEnumerable<ViewInfo>
  {
    readonly RhinoDoc m_doc;
    readonly List<ViewInfo> m_views = new List<ViewInfo>();
    internal NamedViewTable(RhinoDoc doc) { m_doc = doc; }

    public RhinoDoc Document => m_doc;
    public int Count => m_views.Count;
    public ViewInfo this[int index] => index >= 0 && index < m_views.Count ? m_views[index] : null;
    public int FindByName(string name) { return m_views.FindIndex(v => string.Equals(v.Name, name, StringComparison.OrdinalIgnoreCase)); }
    public int Add(ViewInfo view)
    {
      if (view == null || string.IsNullOrEmpty(view.Name)) return -1;
      var copy = new ViewInfo(view);
      int existing = FindByName(view.Name);
      if (existing >= 0) { m_views[existing] = copy; return existing; }
      m_views.Add(copy);
      return m_views.Count - 1;
    }
    public int Add(string name, Guid viewportId)
    {
      var viewport = m_doc.Views.Find(viewportId)?.ActiveViewport;
      if (viewport == null) return -1;
      return Add(new ViewInfo(viewport) { Name = name });
    }
    public bool Delete(int index) { if (index < 0 || index >= m_views.Count) return false; m_views.RemoveAt(index); return true; }
    public bool Delete(string name) { return Delete(FindByName(name)); }
    public bool Rename(int index, string newName)
    {
      if (this[index] == null || string.IsNullOrEmpty(newName)) return false;
      int other = FindByName(newName);
      if (other >= 0 && other != index) return false;
      m_views[index].Name = newName;
      return true;
    }
    public bool Rename(string oldName, string newName) { return Rename(FindByName(oldName), newName); }
    /// <summary>Puts the named view's projection on the view's active viewport.</summary>
    public bool Restore(int index, Display.RhinoView view, bool backgroundAnimation)
    {
      var info = this[index];
      // backgroundAnimation is ignored and the projection is set at once, whereas RhinoCommon can
      // animate the restore in the background.
      return info != null && view != null && view.ActiveViewport.SetViewProjection(info.Viewport, true);
    }
    public IEnumerator<ViewInfo> GetEnumerator() { return m_views.GetEnumerator(); }
    IEnumerator IEnumerable.GetEnumerator() { return GetEnumerator(); }
  }
}
