/*
 * Adapts Eto's graphics handler interface onto a Rhino DisplayPipeline, so Eto-style drawing calls
 * end up in a viewport. Only a few members do work: clearing the frame buffer, drawing a single
 * line or pairs of lines, flushing, and reporting the viewport bounds and the model transform.
 * Most other members throw NotImplementedException. Pens are converted on every call into
 * DisplayPen values. Transform2d packs the 2D affine part of the pipeline's 4x4 model transform
 * into a 3x3 float array.
 */
using System;
using System.Collections.Generic;
using Rhino;
using Rhino.Commands;
using Rhino.Display;
using Rhino.Geometry;
using Rhino.UI;
using Eto.Drawing;
using Rhino.Runtime;

namespace Commands.Commands.Developer
{
  /// <summary>
  /// Each instance wraps the single pipeline given to the constructor. Transform and clip queries
  /// read that pipeline's live viewport state rather than values stored here.
  /// </summary>
  class DisplayPipelineGraphics : Eto.Drawing.Graphics.IHandler
  {
    DisplayPipeline _dp;
    /// <summary>
    /// This native pointer is taken once in the constructor and used only by Flush to call the
    /// unmanaged pipeline flush.
    /// </summary>
    IntPtr _ptrPipeline;
    /// <summary>
    /// It is fixed at 0.75 in the constructor and never recomputed from the display.
    /// </summary>
    float _pointsPerPixel;

    /// <summary>
    /// These three settings are kept so the interface can get and set them, but none of the drawing
    /// methods in this class read them.
    /// </summary>
    public PixelOffsetMode PixelOffsetMode { get; set; } = PixelOffsetMode.None;
    public bool AntiAlias { get; set; } = false;
    public ImageInterpolation ImageInterpolation { get; set; } = ImageInterpolation.None;

    public DisplayPipelineGraphics(DisplayPipeline dp)
    {
      _dp = dp;
      _ptrPipeline = Interop.NativeNonConstPointer(_dp);
      _pointsPerPixel = 0.75f;
    }
    public float PointsPerPixel => _pointsPerPixel;

    public bool IsRetained => true;

    /// <summary>
    /// Each read builds a new Transform2d from the pipeline's current model transform. The result
    /// is a snapshot, so writing to it does not change the pipeline.
    /// </summary>
    public Eto.Drawing.IMatrix CurrentTransform
    {
      get
      {
        return Transform2d.FromTransform(_dp.ModelTransform);
      }
    }

    /// <summary>
    /// Reports the viewport's Bounds rectangle, converted to floats, as the clip. No clip is ever
    /// stored by this handler.
    /// </summary>
    public RectangleF ClipBounds
    {
      get
      {
        var vp = _dp.Viewport;
        var clip = vp.Bounds;
        return new RectangleF(clip.X, clip.Y, clip.Width, clip.Height);
      }
    }

    public string ID { get => throw new NotImplementedException(); set => throw new NotImplementedException(); }
    public Eto.Widget Widget { get => throw new NotImplementedException(); set => throw new NotImplementedException(); }
    public IntPtr NativeHandle => throw new NotImplementedException();

    /// <summary>
    /// Only the brush color is used. It is converted to a System.Drawing color and the whole frame
    /// buffer is cleared to it.
    /// </summary>
    public void Clear(SolidBrush brush)
    {
      _dp.ClearFrameBuffer(brush.Color.ToSystemDrawing());
    }

    public void CreateFromImage(Eto.Drawing.Bitmap image)
    {
      throw new NotImplementedException();
    }

    /// <summary>
    /// Builds a fresh DisplayPen on each call. A cap style not named in the switch keeps the pen's
    /// default cap, and a brush that is not a SolidBrush keeps its default color. Thickness is
    /// copied unchanged.
    /// </summary>
    static DisplayPen DisplayPenFromEtoPen(Pen pen)
    {
      var rv = new DisplayPen();
      switch (pen.LineCap)
      {
        case PenLineCap.Round:
          rv.CapStyle = Rhino.DocObjects.LineCapStyle.Round;
          break;
        case PenLineCap.Butt:
          rv.CapStyle = Rhino.DocObjects.LineCapStyle.Flat;
          break;
        case PenLineCap.Square:
          rv.CapStyle = Rhino.DocObjects.LineCapStyle.Square;
          break;
      }
      if (pen.Brush is SolidBrush sb)
        rv.Color = sb.Color.ToSystemDrawing();
      rv.Thickness = pen.Thickness;
      return rv;
    }
    public void DrawArc(Pen pen, float x, float y, float width, float height, float startAngle, float sweepAngle)
    {
      throw new NotImplementedException();
    }

    public void DrawEllipse(Pen pen, float x, float y, float width, float height)
    {
      throw new NotImplementedException();
    }

    public void DrawImage(Eto.Drawing.Image image, float x, float y)
    {
      throw new NotImplementedException();
    }

    public void DrawImage(Eto.Drawing.Image image, float x, float y, float width, float height)
    {
      throw new NotImplementedException();
    }

    public void DrawImage(Eto.Drawing.Image image, RectangleF source, RectangleF destination)
    {
      throw new NotImplementedException();
    }

    /// <summary>
    /// The Eto coordinates are used directly as model X and Y on the Z=0 plane. The line therefore
    /// goes through whatever transforms the pipeline applies rather than being placed in screen
    /// pixels.
    /// </summary>
    public void DrawLine(Pen pen, float startx, float starty, float endx, float endy)
    {
      var dp = DisplayPenFromEtoPen(pen);
      var line = new Line(startx, starty, 0.0, endx, endy, 0.0);
      _dp.DrawLine(line, dp);
    }

    /// <summary>
    /// Treats the points as separate pairs, not as a connected polyline. For p0,p1,p2,p3 it draws
    /// p0–p1 and p2–p3. With three points only p0–p1 is drawn, and p2 is set as a start that never
    /// gets drawn.
    /// </summary>
    public void DrawLines(Pen pen, IEnumerable<PointF> points)
    {
      // The flag flips on every point. When true, the point starts a segment; when false, it ends
      // the segment and triggers the draw.
      var alter = false;
      // A single Line value is reused for every segment. Its Z coordinates stay 0 because only X
      // and Y are ever assigned.
      Line line = new Line();
      var dp = DisplayPenFromEtoPen(pen);
      foreach (var p in points)
      {
        alter = !alter;
        if (alter)
        {
          line.FromX = p.X;
          line.FromY = p.Y;
        }
        else
        {
          line.ToX = p.X;
          line.ToY = p.Y;
          _dp.DrawLine(line, dp);
        }
      }
    }

    public void DrawPath(Pen pen, IGraphicsPath path)
    {
      throw new NotImplementedException();
    }

    public void DrawPolygon(Pen pen, IEnumerable<PointF> points)
    {
      throw new NotImplementedException();
    }

    public void DrawRectangle(Pen pen, float x, float y, float width, float height)
    {
      throw new NotImplementedException();
    }

    public void DrawText(Font font, Brush brush, float x, float y, string text)
    {
      throw new NotImplementedException();
    }

    public void DrawText(FormattedText formattedText, PointF location)
    {
      throw new NotImplementedException();
    }

    public void FillEllipse(Brush brush, float x, float y, float width, float height)
    {
      throw new NotImplementedException();
    }

    public void FillPath(Brush brush, IGraphicsPath path)
    {
      throw new NotImplementedException();
    }

    public void FillPie(Brush brush, float x, float y, float width, float height, float startAngle, float sweepAngle)
    {
      throw new NotImplementedException();
    }

    public void FillRectangle(Brush brush, float x, float y, float width, float height)
    {
      throw new NotImplementedException();
    }

    /// <summary>
    /// Forwards to the native pipeline flush using the pointer captured in the constructor.
    /// </summary>
    public void Flush()
    {
      UnsafeNativeMethods.CRhinoDisplayPipeline_Flush(_ptrPipeline);
    }

    public void HandleEvent(string id, bool defaultEvent = false)
    {
      throw new NotImplementedException();
    }

    public void UnhandleEvent(string id)
    {
      throw new NotImplementedException();
    }

    public void Initialize()
    {
      throw new NotImplementedException();
    }

    public SizeF MeasureString(Font font, string text)
    {
      throw new NotImplementedException();
    }

    public void MultiplyTransform(Eto.Drawing.IMatrix matrix)
    {
      throw new NotImplementedException();
    }

    public void ResetClip()
    {
      throw new NotImplementedException();
    }

    public void RestoreTransform()
    {
      throw new NotImplementedException();
    }

    public void RotateTransform(float angle)
    {
      throw new NotImplementedException();
    }

    public void SaveTransform()
    {
      throw new NotImplementedException();
    }

    public void ScaleTransform(float scaleX, float scaleY)
    {
      throw new NotImplementedException();
    }

    public void SetClip(RectangleF rectangle)
    {
      throw new NotImplementedException();
    }

    public void SetClip(IGraphicsPath path)
    {
      throw new NotImplementedException();
    }

    public void TranslateTransform(float offsetX, float offsetY)
    {
      throw new NotImplementedException();
    }
  }

  /// <summary>
  /// Holds a 3x3 float matrix built from a Rhino 4x4 transform. Only FromTransform, Elements and Xx
  /// are usable; the other members throw.
  /// </summary>
  class Transform2d : Eto.Drawing.IMatrix
  {
    /// <summary>
    /// Stored row by row. Rows 0 and 1 hold the source transform's X and Y rows, and FromTransform
    /// fixes row 2 to 0,0,1.
    /// </summary>
    float[] _elements = new float[9] { 0, 0, 0, 0, 0, 0, 0, 0, 0 };

    /// <summary>
    /// Drops the Z row and Z column and keeps column 3 as the translation. For example, a
    /// translation by (5, 7, 2) becomes elements 1,0,5, 0,1,7, 0,0,1, and the Z shift of 2 is lost.
    /// </summary>
    public static Transform2d FromTransform(Transform xf)
    {
      var rv = new Transform2d();
      rv._elements[0] = (float)xf[0,0];
      rv._elements[1] = (float)xf[0,1];
      rv._elements[2] = (float)xf[0,3];
      rv._elements[3] = (float)xf[1,0];
      rv._elements[4] = (float)xf[1,1];
      rv._elements[5] = (float)xf[1,3];
      rv._elements[6] = (float)0;
      rv._elements[7] = (float)0;
      rv._elements[8] = (float)1;
      return rv;
    }

    /// <summary>
    /// Returns the internal array itself, so a caller that modifies it changes this matrix.
    /// </summary>
    public float[] Elements => _elements;

    /// <summary>
    /// Maps to element 0, which holds the source transform's [0,0] entry. The other named
    /// components throw.
    /// </summary>
    public float Xx { get => _elements[0]; set { _elements[0] = value; } }
    public float Yx { get => throw new NotImplementedException(); set => throw new NotImplementedException(); }
    public float Xy { get => throw new NotImplementedException(); set => throw new NotImplementedException(); }
    public float Yy { get => throw new NotImplementedException(); set => throw new NotImplementedException(); }
    public float X0 { get => throw new NotImplementedException(); set => throw new NotImplementedException(); }
    public float Y0 { get => throw new NotImplementedException(); set => throw new NotImplementedException(); }

    public object ControlObject => throw new NotImplementedException();

    public void Append(IMatrix matrix)
    {
      throw new NotImplementedException();
    }

    public IMatrix Clone()
    {
      throw new NotImplementedException();
    }

    public void Dispose()
    {
      throw new NotImplementedException();
    }

    public void Invert()
    {
      throw new NotImplementedException();
    }

    public void Prepend(IMatrix matrix)
    {
      throw new NotImplementedException();
    }

    public void Rotate(float angle)
    {
      throw new NotImplementedException();
    }

    public void RotateAt(float angle, float centerX, float centerY)
    {
      throw new NotImplementedException();
    }

    public void Scale(float scaleX, float scaleY)
    {
      throw new NotImplementedException();
    }

    public void ScaleAt(float scaleX, float scaleY, float centerX, float centerY)
    {
      throw new NotImplementedException();
    }

    public void Skew(float skewX, float skewY)
    {
      throw new NotImplementedException();
    }

    public PointF TransformPoint(Eto.Drawing.Point point)
    {
      throw new NotImplementedException();
    }

    public PointF TransformPoint(PointF point)
    {
      throw new NotImplementedException();
    }

    public void Translate(float offsetX, float offsetY)
    {
      throw new NotImplementedException();
    }
  }
}
