/*
 * Offsets a curve along the first face of a surface input and outputs the result as a list of
 * curves. SolveInstance chooses a fitting tolerance, calls OffsetOnSurface and then tries to join
 * the pieces it returns; a zero distance pulls the curve onto the face instead of offsetting it.
 */
using System;
using System.Drawing;
using Grasshopper.Kernel;
using Rhino;
using Rhino.Geometry;
using Rhino.Collections;

namespace CurveComponents
{
  public class Component_OffsetCurveOnSurface : GH_Component, IGH_InitCodeAware
  {
    public Component_OffsetCurveOnSurface() : base("Offset on Srf", "OffsetS", "Offset a curve on a surface with a specified distance.", "Curve", "Util") { }

    /// <summary>
    /// Text typed onto a new component is applied to input 1, the distance.
    /// </summary>
    void IGH_InitCodeAware.SetInitCode(string code) { this.AssignInitCodeToInputParameter(1, code); }

    protected override void RegisterInputParams(GH_InputParamManager pManager)
    {
      pManager.AddCurveParameter("Curve", "C", "Curve to offset", GH_ParamAccess.item);
      pManager.AddNumberParameter("Distance", "D", "Offset distance", GH_ParamAccess.item, 1.0);
      pManager.AddSurfaceParameter("Surface", "S", "Surface for offset operation", GH_ParamAccess.item);
    }

    protected override void RegisterOutputParams(GH_OutputParamManager pManager)
    {
      pManager.AddCurveParameter("Curve", "C", "Resulting offsets", GH_ParamAccess.list);
    }

    protected override void SolveInstance(IGH_DataAccess DA)
    {
      Curve curve = null;
      double dist = double.NaN;
      Brep surf = null;
      if (!DA.GetData(0, ref curve)) return;
      if (!DA.GetData(1, ref dist)) return;
      if (!DA.GetData(2, ref surf)) return;

      if (!RhinoMath.IsValidDouble(dist)) { return; }

      var tolerance = GH_Component.DocumentTolerance();
      // The fitting tolerance is capped at 5% of the distance; with a distance of 0.1 it becomes
      // at most 0.005, so small offsets stay accurate.
      if (dist != 0.0) tolerance = Math.Min(tolerance, Math.Abs(dist) * 0.05);
      // Only the first face is used, even if the input has several.
      Curve[] rc = OffsetOnSurface(surf.Faces[0], curve, dist, tolerance);
      if (rc != null)
      {
        // Joining uses the full document tolerance, not the tighter fitting tolerance.
        var joinres = Curve.JoinCurves(rc, GH_Component.DocumentTolerance());
        if (joinres != null)
        {
          DA.SetDataList(0, joinres);
          return;
        }
        // The unjoined pieces are still output, so the result remains usable even without joining.
        AddRuntimeMessage(GH_RuntimeMessageLevel.Warning, "Offset succeeded, but join failed. Output may be segmented.");
        DA.SetDataList(0, rc);
        return;
      }

      AddRuntimeMessage(GH_RuntimeMessageLevel.Error, "Curve offset failed.");
    }

    static Curve[] OffsetOnSurface(BrepFace face, Curve curve, double distance, double fittingTolerance)
    {
      // With a zero distance the curve is pulled onto the face, which still returns curves that
      // lie on it.
      if (distance == 0.0)
        return curve.PullToBrepFace(face, fittingTolerance);
      return curve.OffsetOnSurface(face, distance, fittingTolerance);
    }

    public override GH_Exposure Exposure { get { return GH_Exposure.secondary | GH_Exposure.obscure; } }
    public override Guid ComponentGuid { get { return new Guid("{B6F5CB51-F260-4c74-BF73-DEB47DE1BF91}"); } }

    protected override Bitmap Icon { get { return Properties.Resources.OffsetOnSurface_24x24; } }
  }
}
