// Stand-in for the host's conduit space filter.
namespace Rhino.Display
{
  public class DisplayConduitSpaceFilter
  {
    public RhinoDoc Document { get; set; }
    public DocObjects.ActiveSpace Space { get; set; }
    /// <summary>A filter of the space only, in any document.</summary>
    public static implicit operator DisplayConduitSpaceFilter(DocObjects.ActiveSpace space) { return new DisplayConduitSpaceFilter { Space = space }; }
  }
}
