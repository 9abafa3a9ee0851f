/*
 * A Rhino display conduit that draws a set of curves in the overlay pass, with a point at each
 * distinct knot of each curve. It can also draw a trim curve in its own color and a deviation line
 * in red. Callers pass geometry in through the Set methods, and the two overrides read those
 * fields on every redraw, so a new value shows at the next redraw. Curve color falls back to the
 * current layer color whenever _curveColor is left at Color.Empty.
 */
using System;
using System.Drawing;
using Rhino;
using Rhino.Display;
using Rhino.Geometry;

namespace Commands.Commands
{
  class DrawCurveConduit : DisplayConduit
  {
    public Curve[] m_Curve { get; private set; }
    public Curve m_trimCurveOnSurface { get; private set; }
    public RhinoDoc m_doc { get; private set; }
    public Color m_trimCurveColor { get; private set; }
    /// <summary>
    /// Color.Empty is the sentinel for using the current layer color, and DrawOverlay checks it
    /// again on each frame.
    /// </summary>
    public Color _curveColor { get; set; }  = Color.Empty;
    public Line m_devLine { get; private set; }
    public DrawCurveConduit(RhinoDoc doc) :base()
    {
      m_doc = doc;
    }

    public void SetDevLine(Line devLine)
    {
      m_devLine = devLine;
    }
    public void SetCurves(Curve[] crv)
    {
      m_Curve = crv;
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
      // The curves are added to the box so the viewport's clipping range covers them; a null or
      // empty array adds nothing.
      if (m_Curve != null && m_Curve.Length > 0)
      {
        for (int i = 0; i < m_Curve.Length; i++)
          e.IncludeBoundingBox(m_Curve[i].GetBoundingBox(false));
      }
      base.CalculateBoundingBox(e);
    }

    protected override void DrawOverlay(DrawEventArgs e)
    {
      var thickness = e.Display.DisplayPipelineAttributes.CurveThickness;
      if (m_Curve != null && m_Curve.Length > 0)
      {
        for (int i = 0; i < m_Curve.Length; i++)
        {
          // The color is resolved inside the loop, so a change of current layer shows on the next
          // redraw without resetting the conduit.
          Color curveColor = _curveColor == Color.Empty? m_doc.Layers.CurrentLayer.Color : _curveColor;
          e.Display.DrawCurve(m_Curve[i], curveColor, thickness);
          //show the knots of the NURBS curve
          if (m_Curve[i].HasNurbsForm() != 0)
          {
            NurbsCurve nurbCurve = m_Curve[i].ToNurbsCurve();
            //draw the first knot and keep track of the previous
            Point3d firstKnotPt = nurbCurve.PointAt(nurbCurve.Knots[0]);
            e.Display.DrawPoint(firstKnotPt, curveColor);
            // Repeated knots are collapsed by comparing each knot with its predecessor against
            // RhinoMath.SqrtEpsilon. For knots {0,0,0,1,2,2,2}, dots are drawn at parameters 0
            // (first knot), 1 (j = 3) and 2 (j = 4), so three dots rather than seven.
            var knots = nurbCurve.Knots;

            //iterate from the second knot
            for (int j = 1; j < knots.Count; j++)
            {
              //if the distance between the two knots is bigger than tolerance
              //then draw a new knot point
              if (Math.Abs(knots[j] - knots[j- 1]) > RhinoMath.SqrtEpsilon)
              {
                firstKnotPt = nurbCurve.PointAt(nurbCurve.Knots[j]);
                e.Display.DrawPoint(firstKnotPt, curveColor);
              }
            }
          }
        }
      }
      if (m_trimCurveOnSurface != null)
      {
        e.Display.DrawCurve(m_trimCurveOnSurface, m_trimCurveColor, thickness);
      }
      if (m_devLine != null)
      {
        // The deviation line is drawn only when it is valid and not Line.Unset, with a red point
        // on each end.
        if (m_devLine.IsValid && m_devLine != Line.Unset)
        {
          e.Display.DrawLine(m_devLine, System.Drawing.Color.Red);
          e.Display.DrawPoint(m_devLine.From, System.Drawing.Color.Red);
          e.Display.DrawPoint(m_devLine.To, System.Drawing.Color.Red);
        }
      }
      base.DrawOverlay(e);
    }
  }
}
