// Stand-in for the host's plug-in defined grip: the Get* queries answer through the Evaluate*
// overrides, guarded against re-entry, and control point indices are checked against the owner's
// NURBS geometry.
using System;
using Rhino.Geometry;

namespace Rhino.DocObjects.Custom
{
  public class CustomGripObject : GripObject
  {
    bool m_in_callback;

    public CustomGripObject() { }

    public virtual double Weight { get; set; } = 1.0;
    public new Point3d OriginalLocation { get { return base.OriginalLocation; } set { base.OriginalLocation = value; } }
    /// <summary>Set when something other than the location changed (a weight), so the grip counts as moved.</summary>
    public bool MovedOtherThanLocation { get { return m_moved_other; } set { m_moved_other = value; } }

    protected virtual bool EvaluateGripDirections(out Vector3d x, out Vector3d y, out Vector3d z) { x = y = z = Vector3d.Zero; return false; }
    protected virtual bool EvaluateSurfaceParameters(out double u, out double v) { u = v = 0; return false; }
    protected virtual bool EvaluateCurveParameter(out double t) { t = 0; return false; }
    protected virtual IndexPair[] EvaluateSurfaceCVIndices() { return null; }
    protected virtual int[] EvaluateCurveCVIndices() { return null; }
    protected virtual void OnUndoMove() { }

    internal override void OnUndoMoveCore() { OnUndoMove(); }

    /// <summary>Runs one override unless an override of this grip is already running (then false).</summary>
    bool Guarded(Func<bool> callback)
    {
      if (m_in_callback) return false;
      m_in_callback = true;
      try { return callback(); }
      finally { m_in_callback = false; }
    }

    internal override bool GetGripDirectionsCore(out Vector3d x, out Vector3d y, out Vector3d z)
    {
      Vector3d a = Vector3d.Zero, b = Vector3d.Zero, c = Vector3d.Zero;
      bool ok = Guarded(() => EvaluateGripDirections(out a, out b, out c));
      x = ok ? a : Vector3d.Zero; y = ok ? b : Vector3d.Zero; z = ok ? c : Vector3d.Zero;
      return ok;
    }

    internal override bool GetSurfaceParametersCore(out double u, out double v)
    {
      double a = 0, b = 0;
      bool ok = Guarded(() => EvaluateSurfaceParameters(out a, out b));
      u = ok ? a : 0; v = ok ? b : 0;
      return ok;
    }

    internal override bool GetCurveParametersCore(out double t)
    {
      double a = 0;
      bool ok = Guarded(() => EvaluateCurveParameter(out a));
      t = ok ? a : 0;
      return ok;
    }

    internal override int GetSurfaceCVIndicesCore(out Tuple<int, int>[] indexSets)
    {
      indexSets = null;
      IndexPair[] pairs = null;
      if (!Guarded(() => { pairs = EvaluateSurfaceCVIndices(); return true; }) || pairs == null || pairs.Length == 0) return 0;
      var surface = Owner?.OwnerNurbsSurface();
      foreach (var p in pairs)
      {
        if (p.I < 0 || p.J < 0) return 0;
        if (surface != null && (p.I >= surface.Points.CountU || p.J >= surface.Points.CountV)) return 0;
      }
      indexSets = new Tuple<int, int>[pairs.Length];
      for (int i = 0; i < pairs.Length; i++) indexSets[i] = Tuple.Create(pairs[i].I, pairs[i].J);
      return pairs.Length;
    }

    internal override int GetCurveCVIndicesCore(ref int[] indices)
    {
      int[] found = null;
      if (!Guarded(() => { found = EvaluateCurveCVIndices(); return true; }) || found == null || found.Length == 0) return 0;
      var curve = Owner?.OwnerNurbsCurve();
      foreach (var i in found)
        if (i < 0 || (curve != null && i >= curve.Points.Count)) return 0;
      indices = (int[])found.Clone();
      return found.Length;
    }
  }
}
