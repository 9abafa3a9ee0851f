// Stand-in for the host's display pipeline: every drawing call draws nothing.
using System;
using Rhino.Geometry;

namespace Rhino.Display
{
  /// <summary>
  /// Drawing here changes nothing on screen, unlike RhinoCommon, where the pipeline draws into the
  /// viewport. Only the colour and transform stacks keep state.
  /// </summary>
  public class DisplayPipeline
  {
    internal DisplayPipeline() { }
    public DisplayPipelineAttributes DisplayPipelineAttributes { get; } = new DisplayPipelineAttributes();
    public RhinoViewport Viewport => RhinoDoc.ActiveDoc.Views.ActiveView.ActiveViewport;
    public DepthMode DepthMode { get; set; }
    /// <summary>The thickness (in pixels) curves are drawn with unless told otherwise.</summary>
    public int DefaultCurveThickness => 1;
    /// <summary>
    /// These flags are fixed here: the pipeline is never printing, capturing, in a shadow prepass,
    /// dynamic or OpenGL, and the DPI scale is 1. RhinoCommon reports the pipeline's real state
    /// instead.
    /// </summary>
    public bool IsPrinting => false;
    public bool IsInViewCapture => false;
    public bool IsShadowPrepass => false;
    public bool IsDynamicDisplay => false;
    public bool IsOpenGL => false;
    public float DpiScale => 1.0f;
    /// <summary>
    /// This is always an empty rectangle here, where RhinoCommon gives the area the pipeline is
    /// clipped to.
    /// </summary>
    public System.Drawing.Rectangle ClipBounds => System.Drawing.Rectangle.Empty;

    readonly System.Collections.Generic.Stack<System.Drawing.Color> m_object_colors = new System.Collections.Generic.Stack<System.Drawing.Color>();
    /// <summary>The colour objects are drawn with, while one is pushed.</summary>
    public void PushObjectColor(System.Drawing.Color color) { m_object_colors.Push(color); }
    public void PopObjectColor() { if (m_object_colors.Count > 0) m_object_colors.Pop(); }
    /// <summary>Asks whether the drawing should stop: nothing interrupts the stand-in's drawing.</summary>
    public bool InterruptDrawing() { return false; }
    /// <summary>Whether a world point is seen in the viewport (projects into its screen port).</summary>
    public bool IsVisible(Point3d worldPoint)
    {
      var vp = Viewport;
      if (vp == null || vp.Size.Width <= 0 || vp.Size.Height <= 0) return false;
      var p = vp.WorldToClient(worldPoint);
      return p.X >= 0 && p.Y >= 0 && p.X <= vp.Size.Width && p.Y <= vp.Size.Height;
    }
    /// <summary>
    /// Each Draw call takes any arguments, ignores them and does nothing, unlike RhinoCommon, which
    /// checks its typed arguments and draws into the viewport.
    /// </summary>
    public void DrawPoint(params object[] args) { }
    public void DrawSurfaceDirectionIndicators(params object[] args) { }
    public void DrawPoints(params object[] args) { }
    public void DrawLine(params object[] args) { }
    public void DrawLines(params object[] args) { }
    public void DrawLinesNoClip(params object[] args) { }
    public void DrawDottedLine(params object[] args) { }
    public enum InferenceLineType { Extension = 0, FadedExtension = 1 }
    public void DrawInferenceLine(Point3d from, Point3d to, System.Drawing.Color color, InferenceLineType type) { }
    public void DrawDottedPolyline(params object[] args) { }
    public void DrawPatternedLine(params object[] args) { }
    public void DrawPatternedPolyline(params object[] args) { }
    public void DrawArrow(params object[] args) { }
    public void DrawDirectionArrow(params object[] args) { }
    public void DrawCurve(params object[] args) { }
    public void DrawPolyline(params object[] args) { }
    public void DrawPolygon(params object[] args) { }
    public void DrawPolygon(System.Collections.Generic.IEnumerable<Geometry.Point3d> points, System.Drawing.Color color, bool filled) { }
    public void DrawCircle(params object[] args) { }
    public void DrawArc(params object[] args) { }
    public void DrawBox(params object[] args) { }
    public void DrawDot(params object[] args) { }
    public void DrawText(params object[] args) { }
    public void Draw2dText(params object[] args) { }
    public void Draw2dLine(params object[] args) { }
    public void Draw2dRectangle(params object[] args) { }
    public void DrawRoundedRectangle(params object[] args) { }
    public void DrawBrepWires(params object[] args) { }
    public void DrawBrepShaded(params object[] args) { }
    public void DrawMeshWires(params object[] args) { }
    public void DrawMeshShaded(params object[] args) { }
    public void DrawMeshFalseColors(params object[] args) { }
    public void DrawMeshesG2(params object[] args) { }
    public void DrawInstanceDefinitionShaded(params object[] args) { }
    /// <summary>The material for shading in the colour (diffuse), as the pipeline sets it up.</summary>
    public DisplayMaterial SetupDisplayMaterial(System.Drawing.Color color) { return new DisplayMaterial(color); }
    public void DrawMeshVertices(params object[] args) { }
    public void DrawExtrusionWires(params object[] args) { }
    public void DrawSurface(params object[] args) { }
    public void DrawSubDWires(params object[] args) { }
    public void DrawSubDShaded(params object[] args) { }
    public void DrawObject(params object[] args) { }
    public void DrawAnnotation(params object[] args) { }
    public void DrawHatch(params object[] args) { }
    public void DrawSprite(params object[] args) { }
    public void DrawSprites(params object[] args) { }
    public void DrawLineArrow(params object[] args) { }
    public void DrawBitmap(params object[] args) { }
    public void DrawZebraPreview(params object[] args) { }
    public void DrawEmapPreview(params object[] args) { }
    public void DrawDraftAnglePreview(params object[] args) { }
    public void DrawCurvaturePreview(params object[] args) { }
    public void DrawConstructionPlane(params object[] args) { }
    public void DrawPath(params object[] args) { }
    public void ClearFrameBuffer(System.Drawing.Color color) { }
    /// <summary>An Eto graphics over the pipeline: here over a picture of the viewport's size that nothing shows.</summary>
    public Eto.Drawing.Graphics CreateEtoGraphics()
    {
      UI.EtoDisplayPipelineProfiler.Record(nameof(CreateEtoGraphics));
      var size = Viewport.Size;
      return new Eto.Drawing.Graphics(new Eto.Drawing.Bitmap(System.Math.Max(1, size.Width), System.Math.Max(1, size.Height), Eto.Drawing.PixelFormat.Format32bppRgba));
    }

    readonly System.Collections.Generic.Stack<Transform> m_model_transforms = new System.Collections.Generic.Stack<Transform>();
    /// <summary>The transform applied to drawn geometry: the last pushed one, else identity.</summary>
    public Transform ModelTransform
    {
      get => m_model_transforms.Count > 0 ? m_model_transforms.Peek() : Transform.Identity;
      set { if (m_model_transforms.Count > 0) m_model_transforms.Pop(); m_model_transforms.Push(value); }
    }
    public void PushModelTransform(Transform xform) { m_model_transforms.Push(xform); }
    public void PopModelTransform() { if (m_model_transforms.Count > 0) m_model_transforms.Pop(); }
    public bool SupportsShading => DisplayPipelineAttributes.ShadingEnabled;
    public void DrawLineNoClip(params object[] args) { }
    public void DrawMarker(params object[] args) { }
    public void Draw3dText(params object[] args) { }
    public void DrawGradientLines(params object[] args) { }
    public void DrawGradientHatch(params object[] args) { }
    public void DrawBoxCorners(params object[] args) { }
    public void DrawPointCloud(params object[] args) { }
    public void DrawLight(params object[] args) { }
    public void DrawCylinder(params object[] args) { }
    public void DrawSphere(params object[] args) { }
    public void DrawCone(params object[] args) { }
    public void DrawTorus(params object[] args) { }
    public void DrawCurvatureGraph(params object[] args) { }
    public void DrawClippingPlaneWires(params object[] args) { }
    /// <summary>The viewport's world-to-clip transform (row-major, as OpenGL reads it column-major).</summary>
    public float[] GetOpenGLWorldToClip(bool includeModelTransform)
    {
      var info = new DocObjects.ViewportInfo(Viewport);
      var t = info.GetXform(DocObjects.CoordinateSystem.World, DocObjects.CoordinateSystem.Clip);
      if (includeModelTransform) t = t * ModelTransform;
      var m = new float[16];
      for (int r = 0; r < 4; r++) for (int c = 0; c < 4; c++) m[c * 4 + r] = (float)t[r, c];
      return m;
    }

    /// <summary>
    /// These static events are declared, but nothing in this stub raises them, whereas RhinoCommon
    /// raises them while each view redraws.
    /// </summary>
    public static event System.EventHandler<CalculateBoundingBoxEventArgs> CalculateBoundingBox;
    public static event System.EventHandler<CalculateBoundingBoxEventArgs> CalculateBoundingBoxZoomExtents;
    public static event System.EventHandler<DrawEventArgs> PreDrawObjects;
    public static event System.EventHandler<DrawEventArgs> PostDrawObjects;
    public static event System.EventHandler<DrawEventArgs> PreDrawTransparentObjects;
    public static event System.EventHandler<DrawEventArgs> DrawForeground;
    public static event System.EventHandler<DrawEventArgs> DrawOverlay;
    /// <summary>Raised before each object is drawn; the stand-in draws no objects, so nothing raises it.</summary>
    public static event System.EventHandler<DrawObjectEventArgs> PreDrawObject;
    /// <summary>Whether the pass being drawn draws wires, surfaces, and the object being drawn.</summary>
    public bool DrawingWires { get; internal set; }
    public bool DrawingSurfaces { get; internal set; }
    public DocObjects.RhinoObject ActiveTopLevelObject { get; internal set; }
    /// <summary>
    /// These depth, cull and enable calls ignore their argument and keep no state here, while in
    /// RhinoCommon they change how the pipeline draws.
    /// </summary>
    public void PushDepthWriting(bool enable) { }
    public void PopDepthWriting() { }
    public void PushDepthTesting(bool enable) { }
    public void PopDepthTesting() { }
    public void PushCullFaceMode(CullFaceMode mode) { }
    public void PopCullFaceMode() { }
    public void EnableColorWriting(bool enable) { }
    /// <summary>Draws what is queued (the stand-in draws nothing).</summary>
    public void Flush() { }
    public ZBiasMode ZBiasMode { get; set; } = ZBiasMode.Disabled;
    /// <summary>The display material of the object in this pipeline: its draw colour as a material.</summary>
    public DisplayMaterial SetupObjectDisplayMaterial(RhinoDoc doc, DocObjects.RhinoObject rhinoObject, System.Drawing.Color color)
    {
      return new DisplayMaterial(color);
    }
    public void EnableDepthWriting(bool enable) { }
    public void EnableDepthTesting(bool enable) { }
    public void EnableLighting(bool enable) { }
    public void EnableClippingPlanes(bool enable) { }
    public System.Drawing.Rectangle Measure2dText(string text, Point2d definitionPoint, bool middleJustified, double rotationRadians, int height, string fontFace)
    {
      // The size is an estimate of half the height per character, with no font measuring,
      // justification or rotation, unlike RhinoCommon. For example, "abcd" at height 20 gives 40
      // by 20 at the definition point, and null text gives width 0.
      return new System.Drawing.Rectangle((int)definitionPoint.X, (int)definitionPoint.Y, text == null ? 0 : text.Length * height / 2, height);
    }
  }
}
