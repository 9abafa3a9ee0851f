// Stand-in for the host's page layout view.
namespace Rhino.Display
{
  public class RhinoPageView : RhinoView
  {
    internal RhinoPageView(RhinoDoc doc, string name) : base(doc, name) { PageName = name; }
    public string PageName { get; set; }
    public double PageWidth { get; set; } = 297;
    public double PageHeight { get; set; } = 210;
    public int PageNumber { get; set; }
  }
}
