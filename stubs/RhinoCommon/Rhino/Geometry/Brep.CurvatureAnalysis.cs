// Stand-in for the host's curvature analysis meshes: the brep's render meshes, each vertex coloured
// by its curvature within the range of the settings' style (red low, through green, to blue high).
using System;
using System.Drawing;

namespace Rhino.Geometry
{
  public partial class Brep
  {
    public static Mesh[] CreateCurvatureAnalysisMesh(Brep brep, ApplicationSettings.CurvatureAnalysisSettingsState state, MeshingParameters meshingParameters)
    {
      var meshes = Mesh.CreateFromBrep(brep, meshingParameters);
      if (meshes == null || state == null) return meshes ?? new Mesh[0];
      Interval range;
      switch (state.Style)
      {
        case ApplicationSettings.CurvatureAnalysisSettings.CurvatureStyle.Gaussian: range = state.GaussRange; break;
        case ApplicationSettings.CurvatureAnalysisSettings.CurvatureStyle.Mean: range = state.MeanRange; break;
        case ApplicationSettings.CurvatureAnalysisSettings.CurvatureStyle.MinRadius: range = state.MinRadiusRange; break;
        default: range = state.MaxRadiusRange; break;
      }
      foreach (var mesh in meshes)
      {
        // Every style is coloured from discrete Gaussian curvature here, and only the range
        // follows the style. RhinoCommon colours the mesh by the curvature that the style names,
        // such as mean curvature or a radius.
        var k = mesh.DiscreteGaussianCurvatures() ?? new double[mesh.Vertices.Count];
        mesh.VertexColors.Clear();
        foreach (var value in k)
        {
          double t = range.Length == 0 ? 0.5 : Math.Max(0, Math.Min(1, range.NormalizedParameterAt(value)));
          mesh.VertexColors.Add(ColorFromHsv(240 * t));
        }
      }
      return meshes;
    }

    static Color ColorFromHsv(double hue)
    {
      double h = hue / 60; int i = (int)Math.Floor(h) % 6; double f = h - Math.Floor(h);
      int v = 255, p = 0, q = (int)(255 * (1 - f)), u = (int)(255 * f);
      switch (i) { case 0: return Color.FromArgb(v, u, p); case 1: return Color.FromArgb(q, v, p); case 2: return Color.FromArgb(p, v, u); case 3: return Color.FromArgb(p, q, v); case 4: return Color.FromArgb(u, p, v); default: return Color.FromArgb(v, p, q); }
    }
  }
}
