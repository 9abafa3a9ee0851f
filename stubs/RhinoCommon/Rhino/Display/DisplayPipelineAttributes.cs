// Stand-in for the host's display attributes: plain settings.
using System.Drawing;

namespace Rhino.Display
{
  /// <summary>
  /// The values are only stored in this object, with no native display mode behind them, unlike
  /// RhinoCommon, where these properties read and write the host's native display attributes.
  /// </summary>
  public class DisplayPipelineAttributes
  {
    /// <summary>What a pipeline draws for: the screen, a capture, a print and so on.</summary>
    public enum ContextsForDraw { Unset = 0, Screen = 1, ViewCapture = 2, Print = 3, Preview = 4, UIPreview = 5 }
    public ContextsForDraw ContextForDraw { get; set; } = ContextsForDraw.Screen;
    public Color ObjectColor { get; set; } = Color.Black;
    public string EnglishName { get; set; } = "Wireframe";
    /// <summary>
    /// This is always the English name here, not a translated one as RhinoCommon gives.
    /// </summary>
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
      /// <summary>How much the view is stretched across (1 for none).</summary>
      public double HorizontalViewportScale { get; set; } = 1;
      /// <summary>How much the view is stretched up and down (1 for none).</summary>
      public double VerticalViewportScale { get; set; } = 1;
    }
    public ViewDisplayAttributes ViewSpecificAttributes { get; } = new ViewDisplayAttributes();
    public System.Guid RealtimeDisplayId { get; set; }
    public bool UseAssignedObjectMaterial { get; set; } = true;
    public CurveThicknessUse CurveThicknessUsage { get; set; } = CurveThicknessUse.ObjectWidth;
    public enum SurfaceThicknessUse { ObjectWidth = 0, PreDefined = 1, UserDefined = 2, Explicit = 3 }
    public enum SurfaceNakedEdgeThicknessUse { ObjectWidth = 0, PreDefined = 1, UserDefined = 2, ExplicitNaked = 3 }
    public enum SurfaceEdgeColorUse { Normal = 0, Picked = 1 }
    public enum SurfaceNakedEdgeColorUse { Normal = 0, Picked = 1 }
    public bool XrayAllObjects { get; set; }
    public bool DisableTransparency { get; set; }
    public bool PerPixelLighting { get; set; }
    public bool ShowEdges { get; set; } = true;
    /// <summary>Whether the surfaces where clipping planes cut closed objects are drawn.</summary>
    public bool ShowClipIntersectionSurfaces { get; set; }
    public bool ShowMeshEdges { get; set; }
    public bool ShowIsoCurves { get; set; } = true;
    public bool ShowCreases { get; set; } = true;
    public bool ShowSilhouttes { get; set; }
    public int EdgeThickness { get; set; } = 1;
    public int SilhoutteThickness { get; set; } = 1;
    public bool EdgeLineUseSingleColor { get; set; }
    public Color EdgeLineColor { get; set; } = Color.Black;
    public bool SilhouetteLineUseSingleColor { get; set; }
    public Color SilhouetteLineColor { get; set; } = Color.Black;
    public bool ShowSurfaceEdges { get; set; } = true;
    public bool ShowSurfaceNakedEdge { get; set; }
    public bool ShowTangentEdges { get; set; } = true;
    public bool ShowTangentSeams { get; set; } = true;
    public int SurfaceNakedEdgeThickness { get; set; } = 1;
    SurfaceNakedEdgeThicknessUse m_naked_edge_thickness_usage = SurfaceNakedEdgeThicknessUse.ObjectWidth;
    public SurfaceNakedEdgeThicknessUse GetSurfaceNakedEdgeThicknessUsage() { return m_naked_edge_thickness_usage; }
    public void SetSurfaceNakedEdgeThicknessUsage(SurfaceNakedEdgeThicknessUse usage) { m_naked_edge_thickness_usage = usage; }
    public void SetSurfaceEdgeThicknessUsage(SurfaceThicknessUse usage) { SurfaceEdgeThicknessUsage = usage; }
    public SurfaceEdgeColorUse SurfaceEdgeColorUsage { get; set; } = SurfaceEdgeColorUse.Normal;
    public Color SurfaceEdgeColor { get; set; } = Color.Black;
    public SurfaceNakedEdgeColorUse SurfaceNakedEdgeColorUsage { get; set; } = SurfaceNakedEdgeColorUse.Normal;
    public Color SurfaceNakedEdgeColor { get; set; } = Color.Black;
    public int SurfaceEdgeColorReductionPercent { get; set; }
    public int SurfaceNakedEdgeColorReductionPercent { get; set; }
    public bool SurfaceIsoColorsUsed { get; set; }
    public Color SurfaceIsoUColor { get; set; } = Color.Black;
    public Color SurfaceIsoVColor { get; set; } = Color.Black;
    /// <summary>The native attributes, for changes made through them (the stand-in keeps none).</summary>
    public System.IntPtr NonConstPointer() { return System.IntPtr.Zero; }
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
    public PointStyle PointStyle { get; set; } = PointStyle.Simple;
    public float PointCloudRadius { get; set; } = 2f;
    public float ShadowTransparencyTolerance { get; set; } = 0.5f;
    /// <summary>How the back faces of shaded objects are drawn.</summary>
    public enum BackfaceStyle { UseFrontFaceSettings = 0, CullBackfaces = 1, UseObjectColor = 2, UseSingleColorForAll = 3 }
    public BackfaceStyle BackfaceDisplayStyle { get; set; } = BackfaceStyle.UseFrontFaceSettings;
    // Lighting and clipping planes.
    public bool UseLightColor { get; set; }
    public bool ShowClippingFills { get; set; } = true;
    public bool ShowClippingEdges { get; set; } = true;
    public bool ClippingShadeSelectedPlane { get; set; }
    public bool ClipSelectionHighlight { get; set; } = true;
    public enum ClippingPlaneFillColorUse { ObjectColor = 0, Black = 1, SolidColor = 2 }
    public ClippingPlaneFillColorUse ClippingPlaneFillColorUsage { get; set; } = ClippingPlaneFillColorUse.ObjectColor;
    public Color ClippingFillColor { get; set; } = Color.Black;
    public enum ClippingEdgeColorUse { ObjectColor = 0, NoColor = 1, SolidColor = 2 }
    public ClippingEdgeColorUse ClippingEdgeColorUsage { get; set; } = ClippingEdgeColorUse.ObjectColor;
    public Color ClippingEdgeColor { get; set; } = Color.Black;
    public enum ClippingShadeColorUse { ObjectColor = 0, BackReverse = 1, SolidColor = 2 }
    public ClippingShadeColorUse ClippingShadeColorUsage { get; set; } = ClippingShadeColorUse.ObjectColor;
    public Color ClippingShadeColor { get; set; } = Color.Black;
    public int ClippingEdgeThickness { get; set; } = 1;
    public int ClippingShadeTransparency { get; set; }
    public bool UseSectionStyles { get; set; }
    // Shadows, grid and axes.
    public bool ShadowsOn { get; set; }
    public int ShadowIntensity { get; set; } = 100;
    public int ShadowMemoryUsage { get; set; } = 4096;
    public int SkylightShadowQuality { get; set; }
    public int ShadowSoftEdgeQuality { get; set; }
    public float ShadowEdgeBlur { get; set; }
    public float ShadowBiasX { get; set; }
    public float ShadowClippingRadius { get; set; }
    public bool ShadowsIgnoreUserDefinedClippingPlanes { get; set; }
    public Color ShadowColor { get; set; } = Color.Black;
    public int AxesSizePercentage { get; set; } = 100;
    public int GridTransparency { get; set; }
    public int GridPlaneTransparency { get; set; } = 90;
    public enum GridPlaneVisibilityMode { ShownInParallelViews = 0, ShownInAllViews = 1 }
    public GridPlaneVisibilityMode GridPlaneVisibility { get; set; } = GridPlaneVisibilityMode.ShownInParallelViews;
    public enum WorldAxesIconColorUse { AxisColors = 0, BackReverse = 1, SolidColor = 2 }
    public WorldAxesIconColorUse WorldAxesIconColorUsage { get; set; } = WorldAxesIconColorUse.AxisColors;
    public bool PlaneUsesGridColor { get; set; }
    public Color GridPlaneColor { get; set; } = Color.Black;
    // Rendered-mode settings: the ground plane and the linear workflow follow the document unless set here.
    public enum GroundPlaneUsages { ByDocument = 0, Custom = 1 }
    public GroundPlaneUsages GroundPlaneUsage { get; set; } = GroundPlaneUsages.ByDocument;
    public enum LinearWorkflowUsages { ByDocument = 0, Custom = 1 }
    public LinearWorkflowUsages LinearWorkflowUsage { get; set; } = LinearWorkflowUsages.ByDocument;
    public bool PreProcessColors { get; set; }
    public bool PreProcessTextures { get; set; }
    public float PreProcessGamma { get; set; } = 2.2f;
    public bool PostProcessFrameBuffer { get; set; }
    public float PostProcessGamma { get; set; } = 2.2f;
    public bool FrontFlatShaded { get; set; }
    public bool FrontOverrideObjectColor { get; set; }
    public Color FrontDiffuse { get; set; } = Color.White;
    public bool BakeTextures { get; set; } = true;
    public double FrontMaterialShine { get; set; }
    public double BackMaterialShine { get; set; }
    public double FrontMaterialTransparency { get; set; }
    public double BackMaterialTransparency { get; set; }
  }
}
