/*
 * Grasshopper component that outputs a circle from a base plane and a radius, defaulting to the
 * world XY plane and radius 1. A negative radius becomes positive on a flipped plane instead of
 * failing.
 */
using System;
using Rhino.Geometry;
using Rhino.Display;
using Grasshopper;
using Grasshopper.Kernel;

namespace CurveComponents
{
  public class Component_Circle : GH_Component, IGH_InitCodeAware
  {
    public Component_Circle()
      : base("Circle", "Cir",
          "Create a circle defined by base plane and radius.",
          "Curve", "Primitive")
    { }
    /// <summary>
    /// Init code typed on the component goes to the Radius input (index 1).
    /// </summary>
    public void SetInitCode(string code) { AssignInitCodeToInputParameter(1, code); }
    protected override void RegisterInputParams(GH_InputParamManager pManager)
    {
      pManager.AddPlaneParameter("Plane", "P", "Base plane of circle", GH_ParamAccess.item, Plane.WorldXY);
      pManager.AddNumberParameter("Radius", "R", "Radius of circle", GH_ParamAccess.item, 1);
    }

    protected override void RegisterOutputParams(GH_OutputParamManager pManager)
    {
      pManager.AddCircleParameter("Circle", "C", "Resulting circle", GH_ParamAccess.item);
    }

    protected override void SolveInstance(IGH_DataAccess DA)
    {
      Plane plane = Plane.Unset;
      double radius = double.NaN;
      // An invalid plane ends the solve with no output and no message.
      if (!DA.GetData(0, ref plane) || !plane.IsValid)
        return;
      if (!DA.GetData(1, ref radius))
        return;

      if (radius < 0.0)
      {
        // Negating both X and Y keeps the normal, since (−X)×(−Y) = X×Y. The circle stays in the
        // same plane with its start point moved to the opposite side.
        plane = new Plane(plane.Origin, -plane.XAxis, -plane.YAxis);
        radius = -radius;
      }

      DA.SetData(0, new Circle(plane, radius));
    }

    public override GH_Exposure Exposure { get { return GH_Exposure.secondary; } }

    public override Guid ComponentGuid => new Guid("{807B86E3-BE8D-4970-92B5-F8CDCB45B06B}");

    protected override System.Drawing.Bitmap Icon => Properties.Resources.Circle_24x24;
  }
}
