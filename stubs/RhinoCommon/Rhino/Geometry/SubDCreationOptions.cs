// Stand-in for the host's options for subdivision objects made from meshes.
namespace Rhino.Geometry
{
  public class SubDCreationOptions : System.IDisposable
  {
    public void Dispose() { }
    public enum InteriorCreaseOption { Unset = 0, None = 1, AtMeshCrease = 2, AtMeshEdge = 3 }
    public enum ConvexCornerOption { Unset = 0, None = 1, AtMeshCorner = 2 }
    public SubDCreationOptions() { }
    public InteriorCreaseOption InteriorCreaseTest { get; set; } = InteriorCreaseOption.None;
    public ConvexCornerOption ConvexCornerTest { get; set; } = ConvexCornerOption.None;
    public enum ConcaveCornerOption { Unset = 0, None = 1, AtMeshCorner = 2 }
    public ConcaveCornerOption ConcaveCornerTest { get; set; } = ConcaveCornerOption.None;
    /// <summary>True to make the limit surface pass through the mesh vertices (the control net here is the mesh either way).</summary>
    public bool InterpolateMeshVertices { get; set; }
    public static SubDCreationOptions Smooth => new SubDCreationOptions();
    public static SubDCreationOptions InteriorCreases => new SubDCreationOptions { InteriorCreaseTest = InteriorCreaseOption.AtMeshCrease };
    public static SubDCreationOptions ConvexCornersAndInteriorCreases => new SubDCreationOptions { InteriorCreaseTest = InteriorCreaseOption.AtMeshCrease, ConvexCornerTest = ConvexCornerOption.AtMeshCorner };
    public static SubDCreationOptions ConvexAndConcaveCornersAndInteriorCreases => new SubDCreationOptions { InteriorCreaseTest = InteriorCreaseOption.AtMeshCrease, ConvexCornerTest = ConvexCornerOption.AtMeshCorner, ConcaveCornerTest = ConcaveCornerOption.AtMeshCorner };
  }
}
