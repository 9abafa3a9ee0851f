/*
 * Draws the live preview of the patch in the patch command's document: the shaded patch through
 * the base brep conduit, surface outlines and a direction indicator in the foreground, and
 * continuity warning labels in the overlay. Each drawing step reads the view model on every pass,
 * so toggling Preview, entering constraint selection or replacing Patch takes effect on the next
 * redraw. Views of other open documents are skipped by comparing runtime serial numbers. The
 * direction indicator is cached per patch brep.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Linq;
using Rhino;
using Rhino.Display;
using Rhino.Geometry;
using Rhino.UI.Internal.TabPanels.Controls;
using Commands.Preview;

namespace Commands.Commands.Patch
{
  class PatchPreview : BrepPreviewConduit
  {
    public PatchViewModel ViewModel { get; }

    /// <summary>
    /// Preview color for Background surfaces
    /// </summary>
    private readonly Color _previewColor = ApplicationSettings.ChooseOneObjectSettings.HighlightColor;

    /// <summary>
    /// Preview color for untrimmed points
    /// </summary>
    private readonly Color _untrimmedColor = ApplicationSettings.AppearanceSettings.SelectedObjectColor;

    /// <summary>
    /// Pairs the brep last used for an indicator with that indicator so redraws of the same patch
    /// reuse it.
    /// </summary>
    private KeyValuePair<Brep, SurfaceDirectionIndicators> _indicator;

    /// <summary>
    /// Rebuilds only for a new brep whose first surface is NURBS, placing the indicator at the
    /// domain midpoint snapped to the nearest knot in each direction with more than one span; for
    /// example knots 0, 0.4, 1 over domain 0 to 1 give mid 0.5 and distances 0.5, 0.1, 0.5, so u
    /// becomes 0.4. Otherwise the cached value is returned.
    /// </summary>
    SurfaceDirectionIndicators DirectionIndicators(Brep b)
    {
      if (_indicator.Key == null || _indicator.Key != b)
      {
        if (_indicator.Key != null)
        {
          _indicator.Key.Dispose();
        }
        if (b.Surfaces[0] is NurbsSurface srf)
        {
          double u = srf.Domain(0).Mid;
          double v = srf.Domain(1).Mid;
          if (srf.SpanCount(0) > 1)
          {
            Double delta = Double.MaxValue;
            Double knot = RhinoMath.UnsetValue;
            foreach (double item in srf.KnotsU)
            {
              double d = Math.Abs(u - item);
              if (d < delta)
              {
                knot = item;
                delta = d;
                // An exact match cannot be beaten, so the search stops.
                if (delta == 0)
                {
                  break;
                }
              }
            }

            if (RhinoMath.IsValidDouble(knot))
            {
              u = knot;
            }
          }

          if (srf.SpanCount(1) > 1)
          {
            Double delta = Double.MaxValue;
            Double knot = RhinoMath.UnsetValue;
            foreach (double item in srf.KnotsV)
            {
              double d = Math.Abs(v - item);
              if (d < delta)
              {
                knot = item;
                delta = d;
                if (delta == 0)
                {
                  break;
                }
              }
            }

            if (RhinoMath.IsValidDouble(knot))
            {
              v = knot;
            }
          }

          Point2d uv = new Point2d(u, v);
          _indicator = new KeyValuePair<Brep, SurfaceDirectionIndicators>(b, new SurfaceDirectionIndicators(srf, uv));
        }
      }
      return _indicator.Value;
    }


    /// <summary>
    /// PatchPreview 
    /// </summary>
    /// <param name="viewModel">ViewModel to get the patch and preview options from</param>
    public PatchPreview(PatchViewModel viewModel)
      : base(viewModel.Document, viewModel.Constraints.Select(o => o.ObjRef).ToArray())
    {
      ViewModel = viewModel;
    }

    protected override void CalculateBoundingBox(CalculateBoundingBoxEventArgs e)
    {
      base.CalculateBoundingBox(e);

      // The patch box is added only while previewing so the view's clipping covers it; a null
      // patch adds an empty box.
      if (ViewModel != null && ViewModel.Preview)
      {
        e.IncludeBoundingBox(ViewModel?.Patch?.GetBoundingBox(false) ?? BoundingBox.Empty);
      }
    }

    protected override void GetPreviewBreps(DrawEventArgs e, out List<PreviewBreps> breps)
    {
      breps = new List<PreviewBreps>();

      if (ViewModel != null && ViewModel.Preview && ViewModel.Patch != null && !ViewModel.SelectingConstraints)
      {
        var previewColor = _previewColor;

        // A patch that supports matched parameterization is tinted with the selected-object color
        // instead of the highlight color.
        if (ViewModel.SupportsMatchedParameterization)
        {
          previewColor = this._untrimmedColor;
        }

        var obj = ViewModel.InputPatch?.Object();
        GetMaterialAndColor(obj, e, out var wireColor, out var material);

        breps.Add(new PreviewBreps(ViewModel.Patch, material, previewColor, -1));
      }
    }

    private void DrawPatchWires(DrawEventArgs e)
    {
      if (ViewModel != null && ViewModel.Patch != null && !ViewModel.SelectingConstraints)
      {
        Color wireColor = ViewModel.Document.Layers.CurrentLayer.Color;
        // Pure black layer colors become white, and the input patch's layer color, when there is
        // one, takes precedence.
        if (wireColor.R == 0 && wireColor.G == 0 && wireColor.B == 0)
        {
          wireColor = Color.White;
        }
        if (ViewModel.InputPatch!=null)
        {
          wireColor = ViewModel.InputPatch.Object().ObjectLayer(ViewModel.InputPatch.Document).Color;
        }
        var previewColor = _previewColor;

        if (ViewModel.SupportsMatchedParameterization)
        {
          previewColor = this._untrimmedColor;
        }
        // Outlines and the direction indicator are drawn only when the base conduit's DrawWires is
        // set.
        if (DrawWires)
        {
          foreach (Surface srf in ViewModel.Patch.Surfaces)
          {
            e.Display.DrawSurface(srf, previewColor, 1);
          }
          var indicator = DirectionIndicators(ViewModel.Patch);
          if (indicator.IsValid)
          {
            e.Display.DrawSurfaceDirectionIndicators(indicator);
          }
        }
      }
    }

    protected override void DrawForeground(DrawEventArgs e)
    {
      base.DrawForeground(e);
      if (e.RhinoDoc == null || e.Viewport == null) return;

      // Conduits draw in every open document's views; this keeps the preview to the command's own
      // document.
      if (e.RhinoDoc.RuntimeSerialNumber != ViewModel.Document.RuntimeSerialNumber) return;

      if (ViewModel.Preview)
      {
        DrawPatchWires(e);
      }
    }

    /// <summary>
    /// Width is text width plus one font height and height is text height plus half a font height,
    /// both scaled by DPI; width is raised to at least the height so one character gives a circle,
    /// and a corner radius of half the height rounds the ends into a pill.
    /// </summary>
    private static void DrawPillDot(DrawEventArgs e, TextDot td, Point3d location, Color fill, Color text, Color border)
    {
      float dpi = e.Display.DpiScale;
      int fontHeight = td.FontHeight;
      Rectangle rc = e.Display.Measure2dText(td.Text, Point2d.Origin, false, 0, fontHeight, td.FontFace);
      float w = (rc.Width + fontHeight) * dpi;
      float h = (Math.Abs(rc.Height) + 0.5f * fontHeight) * dpi;
      w = Math.Max(w, h);
      Point2d p2d = e.Viewport.WorldToClient(location);

      // Pending geometry is flushed and depth testing turned off so the label draws over the
      // scene; the depth state is restored afterwards.
      e.Display.Flush();
      e.Display.PushDepthTesting(false);
      e.Display.DrawRoundedRectangle(new PointF((float)p2d.X, (float)p2d.Y),
        w, h, 0.5f * h, border, 1.3f * dpi, fill);

      e.Display.Draw2dText(td.Text, text, p2d, true, (int)Math.Round(fontHeight * dpi), td.FontFace);

      e.Display.Flush();
      e.Display.PopDepthTesting();
    }

    private void DrawWarnings(DrawEventArgs e)
    {
      Rhino.RhinoDoc Doc = e.RhinoDoc;
      Color borderColor = Color.White;
      Color warn = Color.FromArgb(230, 0, 0);

      void drawTextDots(List<TextDot> dots, int off)
      {
        foreach (var td in dots)
        {
          Point3d loc = td.Point;
          Vector3d sideOffset = Doc.Views.ActiveView.ActiveViewport.CameraX;
          Doc.Views.ActiveView.ActiveViewport.GetWorldToScreenScale(loc, out var ds);
          // GetWorldToScreenScale gives pixels per world unit, so 80 / ds world units spans about
          // 80 pixels at the point, keeping the leader a fixed screen length at any zoom.
          sideOffset *= off * (80 / ds);
          td.FontHeight = 12;
          e.Display.DrawLine(loc, loc + sideOffset, borderColor);
          DrawPillDot(e, td, loc + sideOffset, borderColor, warn, borderColor);
        }
      }

      // G0 labels sit on their points, G1 labels to the right and G2 labels to the left along the
      // active camera's horizontal axis, so labels at a shared point don't overlap.
      drawTextDots(this.ViewModel.G0Warnings, 0);
      drawTextDots(this.ViewModel.G1Warnings, 1);
      drawTextDots(this.ViewModel.G2Warnings, -1);
    }


    protected override void DrawOverlay(DrawEventArgs e)
    {
      if (e.RhinoDoc == null || e.Viewport == null) return;

      if (e.RhinoDoc.RuntimeSerialNumber != ViewModel.Document.RuntimeSerialNumber) return;

      DrawWarnings(e);
    }



  }
}
