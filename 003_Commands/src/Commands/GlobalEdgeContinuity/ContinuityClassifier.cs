using Rhino.Geometry;

namespace Commands.Commands.GlobalEdgeContinuity
{
  /// <summary>
  /// Pure logic – no Rhino application state, safe to unit test.
  /// </summary>
  static class ContinuityClassifier
  {
    /// <summary>
    /// G0 (distance) tolerance.
    /// </summary>
    internal static double G0Limit(EvaluationSettingsProfile s) => s.DTol;

    /// <summary>Determines the Rhino continuity level for a single edge evaluation.</summary>
    internal static ContinuityType Level(EdgeEvaluation e, EvaluationSettingsProfile s)
    {
      // No continuity: endpoints do not meet
      if (e.MaxDist > G0Limit(s))
        return ContinuityType.None;

      // G0: curves meet at some angle
      // Use MaxAngle (instantaneous normal deviation) not the resampled tangent angle; for
      // curvature-discontinuous (G1) edges, chord tangents between widely-separated samples can
      // understate the local angular kink
      if (e.MaxAngle > s.ATol)
        return ContinuityType.G0;

      // G2 (curvature by section): no kink between segments
      if (!e.HasKink)
        return ContinuityType.G2;

      // G1 (tangency by angle): kink detected between segments
      return ContinuityType.G1;
    }

    /// <summary>
    /// How an edge is displayed/colored/legended for the chosen mode: continuities above the mode
    /// are capped to it (shown as the mode).
    /// </summary>
    /// <param name="level">continuity determined for the edge.</param>
    /// <param name="mode">current view mode flag.</param>
    /// <returns>continuity type for display purposes.</returns>
    internal static ContinuityType DisplayLevel(ContinuityType level, ContinuityType mode)
    {
      // For example a G2 edge viewed in G1 mode displays as G1, while a G0 edge stays G0.
      return level <= mode ? level : mode;
    }

    /// <summary>
    /// Toggle setting for good edges: if false they are never counted/shown.
    /// </summary>
    internal static bool IsListed(EdgeEvaluation e, ContinuityType shown, EvaluationSettingsProfile s)
    {
      // Edges that reach the dot mode are "good" and count toward it; <c>showGoodEdges</c>
      // only hides them.
      if (shown >= s.DotMode)
        return s.ShowGoodEdges;
      // any edge limited below the dot mode (i.e. an issue at that continuity) is listed; with
      // filtering on even sub-threshold values qualify
      if (s.ShowFiltered)
        return true;
      switch (s.DotMode)
      {
        case ContinuityType.G1: return e.MaxAngle <= s.AMax;
        case ContinuityType.G2: return e.MaxRel <= s.CRMax && e.MaxAngle <= s.AMax;
        default: return true;
      }
    }

    /// <summary>
    /// True when the edge carries a meaningful value (i.e. worth drawing) for the given continuity type.
    /// </summary>
    internal static bool HasGraph(EdgeEvaluation e, ContinuityType shown, EvaluationSettingsProfile s)
    {
      // The graph is only available for the continuity just below the dot mode, when the edge's
      // value on that measure is within its maximum.
      if (shown != s.DotMode - 1)
        return false;
      switch (s.DotMode)
      {
        case ContinuityType.G0: return e.MaxDist  <= s.DMax;
        case ContinuityType.G1: return e.MaxAngle <= s.AMax;
        case ContinuityType.G2: return e.MaxRel   <= s.CRMax;
        default: return false;
      }
    }
  }
}
