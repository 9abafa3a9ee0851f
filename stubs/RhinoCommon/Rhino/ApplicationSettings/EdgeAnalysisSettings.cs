// Stand-in for the host's Edge analysis settings, kept for the session.
namespace Rhino.ApplicationSettings
{
  public static class EdgeAnalysisSettings
  {
    /// <summary>0 all edges, 1 naked edges, 2 non-manifold edges.</summary>
    public static int ShowEdges { get; set; }
    public static System.Drawing.Color ShowEdgeColor { get; set; } = System.Drawing.Color.FromArgb(255, 0, 255);
  }
}
