// Stand-in for the host's saved curvature analysis settings: a style and its colour ranges.
namespace Rhino.ApplicationSettings
{
  public class CurvatureAnalysisSettingsState
  {
    public CurvatureAnalysisSettings.CurvatureStyle Style { get; set; }
    public Geometry.Interval GaussRange { get; set; }
    public Geometry.Interval MeanRange { get; set; }
    public Geometry.Interval MinRadiusRange { get; set; }
    public Geometry.Interval MaxRadiusRange { get; set; }
  }
}
