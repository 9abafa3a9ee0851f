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
    public static CurvatureAnalysisSettingsState GetCurrentState()
    {
      return new CurvatureAnalysisSettingsState { Style = Style, GaussRange = GaussRange, MeanRange = MeanRange, MinRadiusRange = MinRadiusRange, MaxRadiusRange = MaxRadiusRange };
    }
    public static void RestoreState(CurvatureAnalysisSettingsState state)
    {
      if (state == null) return;
      Style = state.Style; GaussRange = state.GaussRange; MeanRange = state.MeanRange; MinRadiusRange = state.MinRadiusRange; MaxRadiusRange = state.MaxRadiusRange;
    }
    /// <summary>Sets the state's range of its style to the curvatures found at the meshes' vertices.</summary>
    public static bool CalculateCurvatureAutoRange(System.Collections.Generic.IEnumerable<Geometry.Mesh> meshes, ref CurvatureAnalysisSettingsState settings)
    {
      if (meshes == null || settings == null) return false;
      var values = new System.Collections.Generic.List<double>();
      // This stub takes the discrete Gaussian curvature at the vertices for every style, so a
      // Mean, MinRadius or MaxRadius range is also filled with Gaussian values, whereas Rhino
      // measures the curvature of the chosen style.
      foreach (var m in meshes) { var k = m?.DiscreteGaussianCurvatures(); if (k != null) values.AddRange(k); }
      if (values.Count == 0) return false;
      double lo = values[0], hi = values[0];
      foreach (var v in values) { if (v < lo) lo = v; if (v > hi) hi = v; }
      var range = new Geometry.Interval(lo, hi);
      switch (settings.Style)
      {
        case CurvatureStyle.Gaussian: settings.GaussRange = range; break;
        case CurvatureStyle.Mean: settings.MeanRange = range; break;
        case CurvatureStyle.MinRadius: settings.MinRadiusRange = range; break;
        default: settings.MaxRadiusRange = range; break;
      }
      return true;
    }
  }
}
