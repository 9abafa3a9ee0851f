/*
 * Grasshopper component that makes a circle from a center point, a plane normal and a radius. The
 * normal defaults to world Z and the radius to 1, while the center has no default and must be
 * supplied. Any unset or non-finite value ends the solve with no output.
 */
using System;

using Rhino;
using Rhino.Geometry;
using Rhino.Display;

using Grasshopper;
using Grasshopper.Kernel;

namespace CurveComponents
{
  public class Component_CircleCNR : GH_Component, IGH_InitCodeAware
  {
    public Component_CircleCNR()
      : base("Circle CNR", "Circle",
          "Create a circle defined by center, normal and radius.",
          "Curve", "Primitive")
    { }
    /// <summary>
    /// Init code typed on the component goes to the Radius input (index 2).
    /// </summary>
    public void SetInitCode(string code) { AssignInitCodeToInputParameter(2, code); }
    protected override void RegisterInputParams(GH_InputParamManager pManager)
    {
      pManager.AddPointParameter("Center", "C", "Center point", GH_ParamAccess.item);
      pManager.AddVectorParameter("Normal", "N", "Normal vector of circle plane", GH_ParamAccess.item, Vector3d.ZAxis);
      pManager.AddNumberParameter("Radius", "R", "Radius of circle", GH_ParamAccess.item, 1);
    }

    protected override void RegisterOutputParams(GH_OutputParamManager pManager)
    {
      pManager.AddCircleParameter("Circle", "C", "Resulting circle", GH_ParamAccess.item);
    }

    protected override void SolveInstance(IGH_DataAccess DA)
    {
      Point3d center = Point3d.Unset;
      Vector3d normal = Vector3d.Unset;
      double radius = double.NaN;

      if (!DA.GetData(0, ref center)) return;
      if (!DA.GetData(1, ref normal)) return;
      if (!DA.GetData(2, ref radius)) return;
      if (!center.IsValid) return;
      if (!normal.IsValid) return;
      // IsValidDouble rejects NaN, infinities and the unset value, so a bad radius produces
      // nothing.
      if (!RhinoMath.IsValidDouble(radius)) return;

      // The sign of the radius is dropped, so −3 and 3 give the same circle with the same start
      // point.
      DA.SetData(0, new Circle(new Plane(center, normal), Math.Abs(radius)));
    }

    public override GH_Exposure Exposure { get { return GH_Exposure.secondary | GH_Exposure.obscure; } }

    public override Guid ComponentGuid => new Guid("{D114323A-E6EE-4164-946B-E4CA0CE15EFA}");

    protected override System.Drawing.Bitmap Icon => Properties.Resources.CircleCNR_24x24;
  }
}
