// Stand-in for the host's kinds of silhouette curves.
namespace Rhino.Geometry
{
  public enum SilhouetteType
  {
    None = 0, Projecting = 1, TangentProjects = 2, Tangent = 4, Crease = 8, Boundary = 16, NonManifold = 32, SectionCut = 64, MiscellaneousFeature = 128, DraftCurve = 256,
    CreaseHidden = 512, TangentHidden = 1024, Seam = 2048, Section = 4096,
    /// <summary>The outline: where the surface turns away from the view, and its open edges.</summary>
    TypeSilhouetteOuter = Tangent | Boundary,
    TypeCrease = Crease,
    /// <summary>Where a plane silhouette or a clipping plane's own outline is meant, and the outline of a section cut.</summary>
    Plane = 8192, SectionOutline = 16384,
    /// <summary>A smooth outline of a surface seen edge-on; an edge where a surface meets a clipping plane; an edge where two surfaces meet.</summary>
    Silhouette = 32768, SCIEdge = 65536, SSIEdge = 131072
  }
}
