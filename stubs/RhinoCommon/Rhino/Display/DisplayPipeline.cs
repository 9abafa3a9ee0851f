// Stand-in for the host's display pipeline: every drawing call draws nothing.
using System;
using Rhino.Geometry;

namespace Rhino.Display
{
  public class DisplayPipeline
  {
    internal DisplayPipeline() { }
    public DisplayPipelineAttributes DisplayPipelineAttributes { get; } = new DisplayPipelineAttributes();
    public RhinoViewport Viewport => RhinoDoc.ActiveDoc.Views.ActiveView.ActiveViewport;
    public DepthMode DepthMode { get; set; }
    public bool IsPrinting => false;
    public bool IsInViewCapture => false;
    public bool IsShadowPrepass => false;
    public bool IsDynamicDisplay => false;
    public bool IsOpenGL => false;
    public double DpiScale => 1.0;
    public System.Drawing.Rectangle ClipBounds => System.Drawing.Rectangle.Empty;

    public void DrawPoint(params object[] args) { }
    public void DrawPoints(params object[] args) { }
    public void DrawLine(params object[] args) { }
    public void DrawLines(params object[] args) { }
    public void DrawLinesNoClip(params object[] args) { }
    public void DrawDottedLine(params object[] args) { }
    public void DrawDottedPolyline(params object[] args) { }
    public void DrawPatternedLine(params object[] args) { }
    public void DrawPatternedPolyline(params object[] args) { }
    public void DrawArrow(params object[] args) { }
    public void DrawDirectionArrow(params object[] args) { }
    public void DrawCurve(params object[] args) { }
    public void DrawPolyline(params object[] args) { }
    public void DrawPolygon(params object[] args) { }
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
    public void DrawMeshVertices(params object[] args) { }
    public void DrawExtrusionWires(params object[] args) { }
    public void DrawSurface(params object[] args) { }
    public void DrawSubDWires(params object[] args) { }
    public void DrawSubDShaded(params object[] args) { }
    public void DrawObject(params object[] args) { }
    public void DrawAnnotation(params object[] args) { }
    public void DrawHatch(params object[] args) { }
    public void DrawSprite(params object[] args) { }
    public void DrawBitmap(params object[] args) { }
    public void DrawZebraPreview(params object[] args) { }
    public void DrawEmapPreview(params object[] args) { }
    public void DrawDraftAnglePreview(params object[] args) { }
    public void DrawCurvaturePreview(params object[] args) { }
    public void DrawConstructionPlane(params object[] args) { }

    public void PushModelTransform(Transform xform) { }
    public void PopModelTransform() { }
    public void PushDepthWriting(bool enable) { }
    public void PopDepthWriting() { }
    public void PushDepthTesting(bool enable) { }
    public void PopDepthTesting() { }
    public void PushCullFaceMode(CullFaceMode mode) { }
    public void PopCullFaceMode() { }
    public void EnableColorWriting(bool enable) { }
    public void EnableDepthWriting(bool enable) { }
    public void EnableDepthTesting(bool enable) { }
    public void EnableLighting(bool enable) { }
    public void EnableClippingPlanes(bool enable) { }
    public System.Drawing.Rectangle Measure2dText(string text, Point2d definitionPoint, bool middleJustified, double rotationRadians, int height, string fontFace)
    {
      return new System.Drawing.Rectangle((int)definitionPoint.X, (int)definitionPoint.Y, text == null ? 0 : text.Length * height / 2, height);
    }
  }
}
