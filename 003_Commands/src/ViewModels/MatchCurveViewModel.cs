/*
 * Holds the curve-matching options as bindable properties for the dialog and panel, with no logic
 * of its own. Each setter goes through SetProperty so bound controls hear of a change, and
 * whatever reads these values decides how they combine.
 */
using Rhino.Geometry;
using Rhino.UI;

namespace Commands.ViewModels
{
  /// <summary>
  /// The options of curve matching shown by the match curve dialog and panel: the continuity to
  /// match, which end to preserve, and the flags and display settings.
  /// </summary>
  public class MatchCurveViewModel : ViewModel
  {
    /// <summary>
    /// Matching starts at curvature continuity with no end preserved, so an untouched dialog asks
    /// for the strongest match.
    /// </summary>
    private NurbsCurve.NurbsCurveEndConditionType m_continuity = NurbsCurve.NurbsCurveEndConditionType.Curvature;
    private NurbsCurve.NurbsCurveEndConditionType m_preserve = NurbsCurve.NurbsCurveEndConditionType.None;
    private bool m_average;
    private bool m_join;
    private bool m_merge;
    private bool m_perp_to_edge;
    private bool m_show_curvature;
    /// <summary>
    /// The curvature graph starts at a scale of 100; nothing here limits the range a view may set.
    /// </summary>
    private double m_crvgraph_scale = 100.0;
    private bool m_show_polygon;

    /// <summary>
    /// Which end condition the matched end receives.
    /// </summary>
    public NurbsCurve.NurbsCurveEndConditionType Continuity
    {
      get { return m_continuity; }
      set { SetProperty(value, ref m_continuity); }
    }

    /// <summary>
    /// The end condition kept at the other end of the curve, None when nothing is preserved.
    /// </summary>
    public NurbsCurve.NurbsCurveEndConditionType Preserve
    {
      get { return m_preserve; }
      set { SetProperty(value, ref m_preserve); }
    }

    public bool Average
    {
      get { return m_average; }
      set { SetProperty(value, ref m_average); }
    }

    public bool Join
    {
      get { return m_join; }
      set { SetProperty(value, ref m_join); }
    }

    public bool Merge
    {
      get { return m_merge; }
      set { SetProperty(value, ref m_merge); }
    }

    public bool PerpToEdge
    {
      get { return m_perp_to_edge; }
      set { SetProperty(value, ref m_perp_to_edge); }
    }

    /// <summary>
    /// ShowCurvature, CrvGraphScale and ShowPolygon only steer display, not the matched result.
    /// </summary>
    public bool ShowCurvature
    {
      get { return m_show_curvature; }
      set { SetProperty(value, ref m_show_curvature); }
    }

    public double CrvGraphScale
    {
      get { return m_crvgraph_scale; }
      set { SetProperty(value, ref m_crvgraph_scale); }
    }

    public bool ShowPolygon
    {
      get { return m_show_polygon; }
      set { SetProperty(value, ref m_show_polygon); }
    }
  }
}
