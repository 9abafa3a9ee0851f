// Stand-in for the older host API's one-rail sweep arguments: a plain holder read by RhUtil.RhinoSweep1.
using RMA.OpenNURBS;

namespace RMA.Rhino
{
  public class MArgsRhinoSweep1
  {
    public MRhinoPolyEdge m_rail_curve;
    public bool m_bClosed;
    public Arraydouble m_rail_params = new Arraydouble();
    public OnCurve[] m_shape_curves;
    public double m_angle_tolerance;
    public int m_miter_attempts;
    public int m_miter_count;
    public bool m_bUsePivotPoint;
    public int[] m_bUsePoints = new int[2];
    public On3dPoint m_pivot_point;
    public int m_miter_type;
    public int m_simplify;
    public int m_style;
  }
}
