// Stand-in for the host's Curvature analysis settings, kept for the session.
namespace Rhino.ApplicationSettings
{
  public static class CurvatureAnalysisSettings
  {
    public enum CurvatureStyle { Gaussian = 0, Mean = 1, MinRadius = 2, MaxRadius = 3 }
    public static CurvatureStyle Style { get; set; } = CurvatureStyle.Gaussian;
    public static Geometry.Interval GaussRange { get; set; } = new Geometry.Interval(-1, 1);
    public static Geometry.Interval MeanRange { get; set; } = new Geometry.Interval(-1, 1);
    public static Geometry.Interval MinRadiusRange { get; set; } = new Geometry.Interval(0, 10);
    public static Geometry.Interval MaxRadiusRange { get; set; } = new Geometry.Interval(0, 10);
    public static bool ShowIsoCurves { get; set; }
  }
}
