// Stand-in for the older host API's meshing settings.
namespace RMA.OpenNURBS
{
  public class OnMeshParameters : IOnMeshParameters
  {
    public OnMeshParameters() { }
    public double m_grid_amplification = 1.0;
    public double m_tolerance;
    public double m_min_tolerance;
    public double m_relative_tolerance;
    public double m_grid_aspect_ratio;
    public double m_min_edge_length = 0.0001;
    public double m_max_edge_length;
    public double m_refine_angle;
    public bool m_bRefine = true;
    public bool m_bJaggedSeams;
    public bool m_bSimplePlanes;
    public int m_grid_min_count;
    public int m_grid_max_count;
    public bool m_bCustomSettings;
    public bool m_bComputeCurvature;
  }
}
