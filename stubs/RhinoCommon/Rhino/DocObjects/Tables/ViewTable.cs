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
    /// <summary>Restores the four standard views (Top, Front, Right, Perspective active); a headless document has no views.</summary>
    public void DefaultViewLayout()
    {
      if (m_doc.IsHeadless) return;
      foreach (var view in m_views.Where(v => !(v is Display.RhinoPageView)).ToList()) Remove(view);
      foreach (var name in new[] { "Top", "Front", "Right", "Perspective" })
      {
        var view = new Display.RhinoView(m_doc, name);
        m_views.Add(view);
        Display.RhinoView.RaiseCreate(view);
      }
      m_active = m_views.Last();
    }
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
    public Display.RhinoView[] GetViewList(bool includeStandardViews, bool includePageViews)
    {
      return m_views.Where(v => v is Display.RhinoPageView ? includePageViews : includeStandardViews).ToArray();
    }
    public Display.RhinoView[] GetViewList(Display.ViewTypeFilter filter)
    {
      return GetViewList((filter & Display.ViewTypeFilter.Model) != 0, (filter & Display.ViewTypeFilter.Page) != 0);
    }
    public int PageViewCount => m_views.OfType<Display.RhinoPageView>().Count();
    public Display.RhinoPageView[] GetPageViews() { return m_views.OfType<Display.RhinoPageView>().ToArray(); }
    /// <summary>Adds the layout of the viewport id (and name) kept in the model file as a new page of the same name and
    /// size; false when the file has no such layout or the document no views.</summary>
    public bool ImportPageView(string path, Guid viewportId, string name)
    {
      var file = FileIO.File3dm.Read(path, FileIO.File3dm.TableTypeFilter.Settings, FileIO.File3dm.ObjectTypeFilter.None);
      var view = file?.AllPageViews.Find(v => v.Viewport.Id == viewportId && (name == null || v.Name == name));
      if (view == null) return false;
      var size = file.PageSize(viewportId);
      return AddPageView(view.Name, size.Item1, size.Item2) != null;
    }
    /// <summary>Adds a layout page of the size (in page units); a headless document has no views.</summary>
    public Display.RhinoPageView AddPageView(string title) { return AddPageView(title, 297, 210); }
    public Display.RhinoPageView AddPageView(string title, bool setActive) { return AddPageView(title, 297, 210, setActive); }
    /// <summary>The new page becomes the active view (as on Windows).</summary>
    public Display.RhinoPageView AddPageView(string title, double pageWidth, double pageHeight) { return AddPageView(title, pageWidth, pageHeight, true); }
    public Display.RhinoPageView AddPageView(string title, double pageWidth, double pageHeight, bool setActive)
    {
      if (m_doc.IsHeadless) return null;
      if (string.IsNullOrEmpty(title)) title = "Page " + (GetPageViews().Length + 1);
      var page = new Display.RhinoPageView(m_doc, title) { PageWidth = pageWidth, PageHeight = pageHeight, PageNumber = GetPageViews().Length };
      m_views.Add(page);
      Display.RhinoView.RaiseCreate(page);
      if (setActive) m_active = page;
      return page;
    }
    /// <summary>Adds a standard view with the projection; a headless document has no views.</summary>
    public Display.RhinoView Add(string title, Display.DefinedViewportProjection projection, System.Drawing.Rectangle position, bool floating)
    {
      if (m_doc.IsHeadless) return null;
      var view = new Display.RhinoView(m_doc, projection == Display.DefinedViewportProjection.Perspective ? "Perspective" : projection.ToString()) { Floating = floating };
      view.MainViewport.Name = string.IsNullOrEmpty(title) ? view.MainViewport.Name : title;
      if (position.Width > 0 && position.Height > 0) view.MainViewport.Size = position.Size;
      m_views.Add(view);
      Display.RhinoView.RaiseCreate(view);
      return view;
    }
    public bool ModelSpaceIsActive => !(m_active is Display.RhinoPageView);
    internal bool Remove(Display.RhinoView view)
    {
      if (!m_views.Remove(view)) return false;
      if (m_active == view) m_active = m_views.FirstOrDefault();
      Display.RhinoView.RaiseDestroy(view);
      return true;
    }
    public Display.RhinoView[] GetStandardRhinoViews() { return m_views.ToArray(); }
    public IEnumerator<Display.RhinoView> GetEnumerator() { return m_views.GetEnumerator(); }
    IEnumerator IEnumerable.GetEnumerator() { return GetEnumerator(); }
  }
}
