using System;
using Grasshopper.Kernel;
using Grasshopper.Kernel.Types;
using Rhino.Geometry;
using CurveComponents.Properties;
using System.Drawing;

namespace CurveComponents
{
  /// <summary>
  /// A component to project a curve onto another object.
  /// </summary>
  public class Component_ProjectCurves : GH_Component
  {
    public Component_ProjectCurves()
      : base("Project", "Project", "Project a curve onto a Brep.", "Curve", "Util")
    {
    }

    protected override void RegisterInputParams(GH_InputParamManager pManager)
    {
      pManager.Register_CurveParam("Curve", "C", "Curve to project");
      pManager.Register_BRepParam("Brep", "B", "Brep to project onto");
      pManager.Register_VectorParam("Direction", "D", "Projection direction", Vector3d.ZAxis);
    }

    protected override void RegisterOutputParams(GH_OutputParamManager pManager)
    {
      pManager.Register_CurveParam("Curve", "C", "Projected curves");
    }

    protected override void SolveInstance(IGH_DataAccess DA)
    {
      Curve curve = null;
      Brep brep = null;
      Vector3d direction = Vector3d.Unset;

      if (!DA.GetData(0, ref curve))
        return;
      
      if (!DA.GetData(1, ref brep))
        return;

      if (!DA.GetData(2, ref direction))
        return;

      // An unset or invalid direction ends the solve without a message, unlike a zero-length
      // direction, which warns.
      if (!direction.IsValid)
        return;
      
      if (direction.IsZero)
      {
        AddRuntimeMessage(GH_RuntimeMessageLevel.Warning, "Projection vector is zero-length");
        return;
      }

      // Projection uses the document tolerance, so results depend on the active model's units and
      // settings.
      Curve[] curves = Curve.ProjectToBrep(curve, brep, direction, DocumentTolerance());
      // A null result still reaches SetDataList below, leaving the output empty alongside the
      // warning.
      if (curves == null)
        AddRuntimeMessage(GH_RuntimeMessageLevel.Warning, "Projection set is empty");

      DA.SetDataList(0, curves);
    }

    public override GH_Exposure Exposure
    {
      get { return GH_Exposure.secondary | GH_Exposure.obscure; }
    }

    public override Guid ComponentGuid
    {
      // Stored in saved files to identify this component, so it must not change.
      get { return new Guid("{D7EE52FF-89B8-4d1a-8662-3E0DD391D0AF}"); }
    }

    #region icon
    protected override Bitmap Icon
    {
      get { return Resources.Custom_24x24_Project; }
    }
    #endregion
  }
}
