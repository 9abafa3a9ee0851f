// Stand-in for the older host API's global functions.
namespace RMA.Rhino
{
  public static class RhUtil
  {
    public static MRhinoApp RhinoApp() { return MRhinoApp.Instance; }

    /// <summary>Sweeps the shape curves along the rail through the newer API's one-rail sweep; false when nothing is made.</summary>
    public static bool RhinoSweep1(MArgsRhinoSweep1 args, ref OpenNURBS.OnBrep[] breps)
    {
      if (args?.m_rail_curve == null || args.m_shape_curves == null) return false;
      var shapes = System.Linq.Enumerable.Select(args.m_shape_curves, c => c.Curve);
      var made = global::Rhino.Geometry.Brep.CreateFromSweep(args.m_rail_curve.Curve, shapes, args.m_bClosed, global::Rhino.RhinoDoc.ActiveDoc?.ModelAbsoluteTolerance ?? 0.001);
      if (made == null || made.Length == 0) return false;
      breps = System.Linq.Enumerable.ToArray(System.Linq.Enumerable.Select(made, b => new OpenNURBS.OnBrep(b)));
      return true;
    }
  }
}
