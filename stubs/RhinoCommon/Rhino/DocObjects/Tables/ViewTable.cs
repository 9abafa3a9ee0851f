// Stand-in for the host's view table: four standard views; redraws draw nothing.
using System;
using System.Collections;
using System.Collections.Generic;
using System.Linq;

namespace Rhino.DocObjects.Tables
{
  public class ViewTable : IEnumerable<Display.RhinoView>
  {
    readonly RhinoDoc m_doc;
    readonly List<Display.RhinoView> m_views = new List<Display.RhinoView>();
    Display.RhinoView m_active;
    internal ViewTable(RhinoDoc doc)
    {
      m_doc = doc;
      if (doc.IsHeadless) return;
      foreach (var name in new[] { "Top", "Front", "Right", "Perspective" })
        m_views.Add(new Display.RhinoView(doc, name));
      m_active = m_views[3];
    }
    public RhinoDoc Document => m_doc;
    public int Count => m_views.Count;
    public bool RedrawEnabled { get; set; } = true;
    public Display.RhinoView ActiveView
    {
      get { return m_active; }
      set { if (value != null && m_views.Contains(value)) m_active = value; }
    }
    public void Redraw() { }
    public Display.RhinoView Find(string mainViewportName, bool compareCaptions)
    {
      return m_views.FirstOrDefault(v => string.Equals(v.MainViewport.Name, mainViewportName, StringComparison.OrdinalIgnoreCase));
    }
    public Display.RhinoView Find(Guid mainViewportId) { return m_views.FirstOrDefault(v => v.MainViewport.Id == mainViewportId); }
    public Display.RhinoView[] GetViewList(bool includeStandardViews, bool includePageViews) { return includeStandardViews ? m_views.ToArray() : new Display.RhinoView[0]; }
    public Display.RhinoView[] GetStandardRhinoViews() { return m_views.ToArray(); }
    public IEnumerator<Display.RhinoView> GetEnumerator() { return m_views.GetEnumerator(); }
    IEnumerator IEnumerable.GetEnumerator() { return GetEnumerator(); }
  }
}
