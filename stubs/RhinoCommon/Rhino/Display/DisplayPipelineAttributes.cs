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
    public enum CurveThicknessUse { ObjectWidth = 0, PreDefined = 1, UserDefined = 2 }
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
    public CurveThicknessUse SurfaceEdgeThicknessUsage { get; set; } = CurveThicknessUse.ObjectWidth;
    public CurveThicknessUse GetSurfaceEdgeThicknessUsage() { return SurfaceEdgeThicknessUsage; }
    public CurveThicknessUse SubDBoundaryThicknessUsage { get; set; } = CurveThicknessUse.ObjectWidth;
    public CurveThicknessUse SubDCreaseInteriorThicknessUsage { get; set; } = CurveThicknessUse.ObjectWidth;
    public CurveThicknessUse SubDSmoothInteriorThicknessUsage { get; set; } = CurveThicknessUse.ObjectWidth;
    public CurveThicknessUse SubDNonManifoldThicknessUsage { get; set; } = CurveThicknessUse.ObjectWidth;
    public int MeshEdgeThickness { get; set; } = 1;
    public PointStyle PointCloudStyle { get; set; } = PointStyle.Simple;
    public float PointCloudRadius { get; set; } = 2f;
    public float ShadowTransparencyTolerance { get; set; } = 0.5f;
  }
}
