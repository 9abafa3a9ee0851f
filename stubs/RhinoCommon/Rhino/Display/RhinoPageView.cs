// Stand-in for the host's page layout view.
namespace Rhino.Display
{
  public class RhinoPageView : RhinoView
  {
    internal RhinoPageView(RhinoDoc doc, string name) : base(doc, name) { PageName = name; }
    public string PageName { get; set; }
    public string Description { get; set; }
    readonly System.Collections.Generic.List<int> m_groups = new System.Collections.Generic.List<int>();
    /// <summary>Puts the layout in the layout group of the index.</summary>
    public bool AddToPageViewGroup(int groupIndex)
    {
      if (Document?.PageViewGroups[groupIndex] == null || m_groups.Contains(groupIndex)) return false;
      m_groups.Add(groupIndex);
      return true;
    }
    public bool RemoveFromPageViewGroup(int groupIndex) { return m_groups.Remove(groupIndex); }
    internal bool IsInPageViewGroup(int groupIndex) { return m_groups.Contains(groupIndex); }
    /// <summary>Raised when a layout's properties change (the stand-in raises it for no change yet).</summary>
    public static event System.EventHandler<PageViewPropertiesChangeEventArgs> PageViewPropertiesChange;
    public double PageWidth { get; set; } = 297;
    public double PageHeight { get; set; } = 210;
    public int PageNumber { get; set; }
    public string PaperName { get; set; }
    readonly System.Collections.Generic.List<DocObjects.DetailViewObject> m_details = new System.Collections.Generic.List<DocObjects.DetailViewObject>();
    public DocObjects.DetailViewObject[] GetDetailViews() { return m_details.ToArray(); }
    /// <summary>Adds a detail between the page corners showing a new viewport with the projection.</summary>
    public DocObjects.DetailViewObject AddDetailView(string title, Geometry.Point2d corner0, Geometry.Point2d corner1, DefinedViewportProjection initialProjection)
    {
      var viewport = new RhinoViewport(this, initialProjection == DefinedViewportProjection.Perspective ? "Perspective" : initialProjection.ToString()) { Name = title };
      var detail = new DocObjects.DetailViewObject(viewport);
      detail.m_geometry = new Geometry.DetailView(new Geometry.Point3d(corner0.X, corner0.Y, 0), new Geometry.Point3d(corner1.X, corner1.Y, 0)) { IsParallelProjection = viewport.IsParallelProjection };
      detail.m_attributes = new DocObjects.ObjectAttributes { Name = title, Space = DocObjects.ActiveSpace.PageSpace };
      detail.Document = Document;
      m_details.Add(detail);
      return detail;
    }
  }
}
