// Stand-in for the host's display attributes: plain settings.
using System.Drawing;

namespace Rhino.Display
{
  public class DisplayPipelineAttributes
  {
    public Color ObjectColor { get; set; } = Color.Black;
    public string EnglishName { get; set; } = "Wireframe";
    public string LocalName => EnglishName;
    public bool ShadingEnabled { get; set; }
    public int PointRadius { get; set; } = 3;
    public int CurveThickness { get; set; } = 1;
    public enum CurveThicknessUse { ObjectWidth = 0, PreDefined = 1, UserDefined = 2, ForceOff = 3 }
    public sealed class ViewDisplayAttributes
    {
      public bool DrawGrid { get; set; } = true;
      public bool DrawGridAxes { get; set; } = true;
      public bool DrawZAxis { get; set; }
      public bool DrawWorldAxes { get; set; } = true;
    }
    public ViewDisplayAttributes ViewSpecificAttributes { get; } = new ViewDisplayAttributes();
    public System.Guid RealtimeDisplayId { get; set; }
    public bool UseAssignedObjectMaterial { get; set; } = true;
    public CurveThicknessUse CurveThicknessUsage { get; set; } = CurveThicknessUse.ObjectWidth;
    public enum SurfaceThicknessUse { ObjectWidth = 0, PreDefined = 1, UserDefined = 2 }
    public enum SubDThicknessUse { ObjectWidth = 0, PreDefined = 1, UserDefined = 2 }
    public SurfaceThicknessUse SurfaceEdgeThicknessUsage { get; set; } = SurfaceThicknessUse.ObjectWidth;
    public SurfaceThicknessUse GetSurfaceEdgeThicknessUsage() { return SurfaceEdgeThicknessUsage; }
    public int SurfaceEdgeThickness { get; set; } = 1;
    public float SurfaceEdgeThicknessScale { get; set; } = 1f;
    public SubDThicknessUse SubDBoundaryThicknessUsage { get; set; } = SubDThicknessUse.ObjectWidth;
    public SubDThicknessUse SubDCreaseInteriorThicknessUsage { get; set; } = SubDThicknessUse.ObjectWidth;
    public SubDThicknessUse SubDSmoothInteriorThicknessUsage { get; set; } = SubDThicknessUse.ObjectWidth;
    public SubDThicknessUse SubDNonManifoldThicknessUsage { get; set; } = SubDThicknessUse.ObjectWidth;
    public int SubDBoundaryEdgeThickness { get; set; } = 1;
    public int SubDCreaseInteriorEdgeThickness { get; set; } = 1;
    public int SubDSmoothInteriorEdgeThickness { get; set; } = 1;
    public int SubDNonManifoldEdgeThickness { get; set; } = 1;
    public float SubDBoundaryThicknessScale { get; set; } = 1f;
    public float SubDCreaseInteriorThicknessScale { get; set; } = 1f;
    public float SubDSmoothInteriorThicknessScale { get; set; } = 1f;
    public float SubDNonManifoldThicknessScale { get; set; } = 1f;
    public int MeshEdgeThickness { get; set; } = 1;
    public float CurveThicknessScale { get; set; } = 1f;
    public PointStyle PointCloudStyle { get; set; } = PointStyle.Simple;
    public float PointCloudRadius { get; set; } = 2f;
    public float ShadowTransparencyTolerance { get; set; } = 0.5f;
  }
}
