/*
 * A Rhino display conduit that previews surface refitting: lower and upper surface sets, brep
 * wires, optional control-point grips, a trim curve, labelled maximum-deviation lines and a
 * DeviationDisplay. Callers set geometry through the Set methods, and CalculateBoundingBox and
 * DrawOverlay read those fields on each redraw, while deviation samples are drawn in
 * PostDrawObjects. Deviation measures are pulled lazily from a source delegate. SetDeviationSource
 * stores the source and clears the display, and the delegate runs only once the display is shown,
 * at most once per source. SetSurfaces resets the wire density, so SetWireDensity must be called
 * after it.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Linq;
using Rhino;
using Rhino.Display;
using Rhino.Geometry;
using Rhino.UI;

namespace Commands.Commands
{
  class DrawSurfaceConduit : DisplayConduit
  {
    public bool m_bGripsOn { get; set; }
    public Surface[] m_SrfLower { get; private set; } 
    public Surface[] m_SrfUpper { get; private set; } 
    public int m_wireDensity { get; private set; } 
    public Curve m_trimCurveOnSurface { get; private set; }
    public RhinoDoc m_doc { get; private set; }
    public Color m_trimCurveColor { get; private set; }
    public Color _surfColor { get; set; } = Color.Empty;
    public Brep m_brep { get; private set; } = null;
    public Line m_devLine { get; private set; }
    public Line[] m_srfDevLines { get; private set; } = new Line[0];
    public bool m_bShowDeviation { get; private set; } = false;
    public DeviationAnalysis m_analysis { get; } = null;
    public DeviationDisplay m_deviationDisplay { get; } = null;
    /// <summary>
    /// Produces the measures. Together with m_bDeviationToFace and m_deviationKeep, its result is
    /// handed to the display's SetMeasures.
    /// </summary>
    private Func<BrepDeviationMeasure[]> m_deviationSource = null;
    private bool m_bDeviationToFace = false;
    private Func<int, BrepDeviationSample, bool> m_deviationKeep = null;
    /// <summary>
    /// Set once the current source has been evaluated, so toggling the display on and off does not
    /// run the source again.
    /// </summary>
    private bool m_bDeviationMeasured = false;
    public DrawSurfaceConduit(RhinoDoc doc, bool gripsOn = false, DeviationAnalysis analysis = null, DeviationDisplay display = null)
    {
      m_doc = doc;
      m_bGripsOn = gripsOn;
      // With no analysis given, one is built from the document's absolute tolerance; with no
      // display given, a DeviationPointsDisplay is used.
      m_analysis = analysis ?? new DeviationAnalysis(doc.ModelAbsoluteTolerance);
      m_deviationDisplay = display ?? new DeviationPointsDisplay();
    }

    public void SetDevLine(Line devLine)
    {
      m_devLine = devLine;
    }
    public void SetSrfDevLines(IEnumerable<Line> srfDevLines)
    {
      // Invalid lines are dropped here so DrawOverlay can label every remaining line; a null
      // argument leaves an empty array.
      m_srfDevLines = srfDevLines?.Where(line => line.IsValid).ToArray() ?? new Line[0];
    }
    public void SetDeviation(BrepDeviationMeasure measure)
    {
      // Wraps a single measure as a one-element source with toFace false and no keep filter.
      SetDeviationSource(() => new[] { measure }, false);
    }
    public void SetDeviationSource(Func<BrepDeviationMeasure[]> source, bool toFace, Func<int, BrepDeviationSample, bool> keep = null)
    {
      m_deviationSource = source;
      m_bDeviationToFace = toFace;
      m_deviationKeep = keep;
      m_bDeviationMeasured = false;
      // Clearing the display first means no measures from the previous source remain while hidden.
      // If the display is currently shown, ShowDeviation measures the new source at once.
      m_deviationDisplay.SetMeasures(null, false, null);
      ShowDeviation(m_bShowDeviation);
    }
    public void ShowDeviation(bool show)
    {
      m_bShowDeviation = show;
      // The source runs only when the display is shown, not yet measured, and present; hiding
      // keeps the measures already set.
      if (show && !m_bDeviationMeasured && m_deviationSource != null)
      {
        m_deviationDisplay.SetMeasures(m_deviationSource(), m_bDeviationToFace, m_deviationKeep);
        m_bDeviationMeasured = true;
      }
    }
    public void SetBrep(Brep brep)
    {
      m_brep = brep;
    }
    public void SetSurfaces(Surface[] srfLower, Surface[] srfUpper = null)
    {
      m_SrfLower = srfLower;
      m_SrfUpper = srfUpper;
      // Density returns to 1 for every new surface set.
      m_wireDensity = 1;
    }
    public void SetWireDensity(int wireDensity)
    {
      m_wireDensity = wireDensity;
    }
    public void SetTrimCurveOnSurface(Curve crv)
    {
      m_trimCurveOnSurface = crv;
    }
    public void SetTrimCurveColor(Color color)
    {
      m_trimCurveColor = color;
    }

    protected override void CalculateBoundingBox(CalculateBoundingBoxEventArgs e)
    {
      if (m_SrfLower != null && m_SrfLower.Length > 0)
      {
        for (int i = 0; i < m_SrfLower.Length; i++)
          e.IncludeBoundingBox(m_SrfLower[i].GetBoundingBox(false));
      }
      if (m_SrfUpper != null && m_SrfUpper.Length > 0)
      {
        for (int i = 0; i < m_SrfUpper.Length; i++)
          e.IncludeBoundingBox(m_SrfUpper[i].GetBoundingBox(false));
      }
      if (m_brep != null)
        e.IncludeBoundingBox(m_brep.GetBoundingBox(false));
      // The deviation display's extent is added only while it is shown, so hidden samples don't
      // widen the clipping range.
      if (m_bShowDeviation)
        e.IncludeBoundingBox(m_deviationDisplay.GetBoundingBox(m_analysis));
      base.CalculateBoundingBox(e);
    }

    protected override void PostDrawObjects(DrawEventArgs e)
    {
      // Deviation samples are drawn in the PostDrawObjects pass, while everything else this
      // conduit draws goes in the overlay.
      if (m_bShowDeviation)
        m_deviationDisplay.Draw(e.Display, m_analysis);
      base.PostDrawObjects(e);
    }

    /// <summary>
    /// Draws a deviation line, red when its length exceeds the model tolerance and green otherwise,
    /// plus a leader and a text dot with the formatted length. The dot sits about 40 pixels from
    /// the line's start, along the camera up axis plus side times the camera right axis. side is -1
    /// for the edge maximum and 1 for surface maxima, so the labels lean opposite ways. Nothing is
    /// drawn if the start is invalid or no positive screen scale is obtained.
    /// </summary>
    private void DrawMaximum(DrawEventArgs e, Line line, string format, double side)
    {
      var from = line.From;
      if (!from.IsValid || !e.Viewport.GetWorldToScreenScale(from, out var scale)
        || !(scale > 0))
      {
        return;
      }
      const int pixels = 40;
      // pixels / scale turns 40 screen pixels into model units. At a scale of 20, the camera
      // vector sum is multiplied by 2.
      var offset = (e.Viewport.CameraY + side * e.Viewport.CameraX) * (pixels / scale);
      var tolerance = m_doc.ModelAbsoluteTolerance;
      var color = line.Length > tolerance
        ? System.Drawing.Color.FromArgb(230, 0, 0)
        : System.Drawing.Color.FromArgb(76, 160, 50);
      // The precision is one more than DigitsAfterDecimal's value for the tolerance, or the
      // document display precision if that is larger. With 3 and 2, the length is printed in F4
      // under the invariant culture.
      var precision = Math.Max(
        global::Commands.Commands.GlobalEdgeContinuity.GlobalEdgeContinuityViewModel.DigitsAfterDecimal(tolerance) + 1,
        m_doc.ModelDistanceDisplayPrecision);
      e.Display.DrawLine(line, color);
      e.Display.DrawLine(from, from + offset, System.Drawing.Color.AliceBlue);
      var text = string.Format(format, line.Length.ToString(
        "F" + precision, System.Globalization.CultureInfo.InvariantCulture));
      var dot = new TextDot(text, from + offset) { FontHeight = 10 };
      e.Display.DrawDot(dot, color, System.Drawing.Color.White, color);
    }

    /// <summary>
    /// Runs only when grips are on and ns is not null. Draws the control polygon of ns along each U
    /// row and each V column, then every control point. bSecondPattern switches to patterned lines
    /// and adds an enlarged X at each j == 0 point. Otherwise dotted lines are used, and
    /// bSpecialEdges adds the X on the last V index.
    /// </summary>
    protected void DrawGrips(DisplayPipeline dp, NurbsSurface ns, Color drawColor, bool bSecondPattern, bool bSpecialEdges)
    {
      if (ns != null && m_bGripsOn)
      {
        Point3d p, p1;
        //Draw the surface control polygon
        for (int i = 0; i < ns.Points.CountU; i++)
        {
          ns.Points.GetPoint(i, 0, out p1);
          for (int j = 1; j < ns.Points.CountV; j++)
          {
            p = p1;
            ns.Points.GetPoint(i, j, out p1);
            if (bSecondPattern)
              dp.DrawPatternedLine(p, p1, drawColor, 0x1111, 1);
            else
              dp.DrawDottedLine(p, p1, drawColor);
          }
        }

        // The second pass joins points along U for each fixed V, completing the grid.
        for (int j = 0; j < ns.Points.CountV; j++)
        {
          ns.Points.GetPoint(0, j, out p1);
          for (int i = 1; i < ns.Points.CountU; i++)
          {
            p = p1;
            ns.Points.GetPoint(i, j, out p1);
            if (bSecondPattern)
              dp.DrawPatternedLine(p, p1, drawColor, 0x1111, 1);
            else
              dp.DrawDottedLine(p, p1, drawColor);
          }
        }

        float pointSize = dp.DisplayPipelineAttributes.PointRadius;
        // The X marker is about 5/3 of the point radius; a radius of 3 gives 5.
        float pointsize2 = pointSize * 1.66667f;
        var point_style = Rhino.Display.PointStyle.ControlPoint;
        for (int i = 0; i < ns.Points.CountU; i++)
        {
          for (int j = 0; j < ns.Points.CountV; j++)
          {
            ns.Points.GetPoint(i, j, out p);
            if (bSecondPattern)
            {
              if (j == 0)
                dp.DrawPoint(p, PointStyle.X, pointsize2, drawColor);
              dp.DrawPoint(p, PointStyle.RoundSimple, pointSize, drawColor);
            }
            else
            {
              if (bSpecialEdges && j == ns.Points.CountV - 1)
                dp.DrawPoint(p, PointStyle.X, pointsize2, drawColor);
              dp.DrawPoint(p, point_style, pointSize, drawColor);
            }
          }
        }
      }
    }
    
    protected override void DrawOverlay(DrawEventArgs e)
    {
      var dp = e.Display;
      var thickness = dp.DisplayPipelineAttributes.CurveThickness;
      // When _surfColor is Empty, the current layer color is used for surfaces, brep wires and
      // grips alike.
      Color surfColor = _surfColor == Color.Empty? m_doc.Layers.CurrentLayer.Color : _surfColor;
      if (m_SrfLower != null && m_SrfLower.Length > 0)
      {
        for (int i = 0; i < m_SrfLower.Length; i++)
        {
          e.Display.DrawSurface(m_SrfLower[i], surfColor , m_wireDensity);
          // Drawing of further surfaces stops as soon as the pipeline reports an interrupt.
          if (dp.InterruptDrawing())
            break;
        }
      }
      if (m_SrfUpper != null && m_SrfUpper.Length > 0)
      {
        for (int i = 0; i < m_SrfUpper.Length; i++)
        {
          e.Display.DrawSurface(m_SrfUpper[i], surfColor, m_wireDensity);
          if (dp.InterruptDrawing())
            break;
        }
      }

      // Upper surfaces get the second grip pattern. Lower ones mark their last V row with an X
      // only when upper surfaces exist. Grips are drawn only for surfaces whose HasNurbsForm
      // returns 1.
      if (m_bGripsOn)
      {
        if (m_SrfUpper != null && m_SrfUpper.Length > 0)
        {
          for (int i = 0; i < m_SrfUpper.Length; i++)
          {
            if (m_SrfUpper[i].HasNurbsForm() == 1)
            {
              NurbsSurface ns = m_SrfUpper[i].ToNurbsSurface();
              this.DrawGrips(e.Display, ns, surfColor, true, true);
            }
            if (dp.InterruptDrawing())
              break;
          }
        }

        if (this.m_SrfLower != null && this.m_SrfLower.Length > 0)
        {
          for (int i = 0; i < m_SrfLower.Length; i++)
          {
            if (m_SrfLower[i].HasNurbsForm() == 1)
            {
              NurbsSurface ns = m_SrfLower[i].ToNurbsSurface();
              this.DrawGrips(e.Display, ns, surfColor, false, m_SrfUpper != null && m_SrfUpper.Length > 0);
            }
            if (dp.InterruptDrawing())
              break;
          }
        }
      }

      if (m_brep != null)
      {
        e.Display.DrawBrepWires(m_brep, surfColor, m_wireDensity);
        // Each face's grips come from its underlying surface converted to NURBS, and the loop ends
        // early on interrupt.
        for (int i = 0; m_bGripsOn && i < m_brep.Faces.Count && !dp.InterruptDrawing(); i++)
        {
          NurbsSurface ns = m_brep.Faces[i].UnderlyingSurface().ToNurbsSurface();
          this.DrawGrips(e.Display, ns , surfColor, false, false);
        }
      }
      if (m_trimCurveOnSurface != null)
      {
        e.Display.DrawCurve(m_trimCurveOnSurface, m_trimCurveColor, thickness);
      }
      if (m_devLine != null)
      {
        if (m_devLine.IsValid && m_devLine != Line.Unset)
        {
          // The edge maximum label goes to side -1, and surface maxima to side 1.
          DrawMaximum(e, m_devLine, Localization.LocalizeString(
            "Edge max: {0}", 3255), -1);
        }
      }
      foreach (var line in m_srfDevLines)
      {
        DrawMaximum(e, line, Localization.LocalizeString(
          "Surface max: {0}", 3256), 1);
      }

      base.DrawOverlay(e);
    }
  }
}
