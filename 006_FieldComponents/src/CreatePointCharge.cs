/*
 * Builds a field holding one point charge from a location, a charge amount and a decay, optionally
 * limited to a box. Inputs are read in order, and any missing required input ends the solve with
 * no output.
 */
using System;
using System.Drawing;

using Rhino;
using Rhino.Geometry;

using Grasshopper.Kernel;
using Grasshopper.Kernel.Data;
using Grasshopper.Kernel.Types;

using Rhino.Display;
using Rhino.Collections;

namespace FieldComponents
{
  public class CreatePointCharge : GH_Component
  {
    public CreatePointCharge()
      : base("Point Charge", "PCharge", "Create a field due to a point charge", "Vector", "Field")
    {
    }

    protected override System.Drawing.Bitmap Icon { get { return global::FieldComponents.Properties.Resources.Component_PointCharge_24x24; } }
    public override GH_Exposure Exposure { get { return GH_Exposure.primary; } }
    public override Guid ComponentGuid { get { return new Guid("{CFFDBAF3-8D33-4b38-9CAD-C264AF9FC3F4}"); } }

    protected override void RegisterInputParams(GH_InputParamManager pManager)
    {
      pManager.AddPointParameter("Point", "P", "Location of point charge", GH_ParamAccess.item);
      pManager.AddNumberParameter("Charge", "C", "Charge of point object", GH_ParamAccess.item, 1);
      pManager.AddNumberParameter("Decay", "D", "Decay of charge potential", GH_ParamAccess.item, 2);
      pManager.AddBoxParameter("Bounds", "B", "Optional bounds for the field", GH_ParamAccess.item);

      // Hides the viewport preview of the point input.
      pManager.HideParameter(0);
      pManager[3].Optional = true;
    }

    protected override void RegisterOutputParams(GH_OutputParamManager pManager)
    {
      pManager.AddFieldParameter("Field", "F", "Field due to point charge", GH_ParamAccess.item);
    }

    protected override void SolveInstance(IGH_DataAccess DA)
    {
      Point3d P = Point3d.Unset;
      // NaN starting values let the validity checks below catch numbers that never arrived.
      double charge = double.NaN, decay = double.NaN;
      Box bounds = Box.Unset;

      if (!DA.GetData(0, ref P)) return;
      if (!DA.GetData(1, ref charge)) return;
      if (!DA.GetData(2, ref decay)) return;
      DA.GetData(3, ref bounds);

      // An unset point, or a NaN or infinite charge or decay, ends the solve silently, without a
      // runtime message, and leaves the output empty.
      if (!P.IsValid) return;
      if (!RhinoMath.IsValidDouble(charge)) return;
      if (!RhinoMath.IsValidDouble(decay)) return;

      var comp = new GH_PointCharge();
      comp.Location = P;
      comp.Charge = charge;
      comp.Decay = decay;
      // IsLimited and Limits are set only when a valid bounds box came in.
      if(bounds.IsValid)
      {
        comp.IsLimited = true;
        comp.Limits = bounds;
      }

      var output = new GH_Field();
      output.Elements.Add(comp);

      DA.SetData(0, output);
    }
  }
}
