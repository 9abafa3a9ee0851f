// Stand-in for the host's conduit space filter.
namespace Rhino.Display
{
  public class DisplayConduitSpaceFilter
  {
    public RhinoDoc Document { get; set; }
    public DocObjects.ActiveSpace Space { get; set; }
  }
}
