// Stand-in for a vertex, edge or face of the host's subdivision object.
namespace Rhino.Geometry
{
  public class SubDComponent
  {
    internal SubDComponent(ComponentIndex index) { ComponentIndex = index; }
    public ComponentIndex ComponentIndex { get; }
    /// <summary>A component found in its object is one of the object's live components.</summary>
    public bool IsDeleted => false;
  }
}
