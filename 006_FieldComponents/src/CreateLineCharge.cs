/*
 * Wraps a single line-segment charge in a new field. The segment and the charge are required, and
 * an optional box limits where the field acts. The resulting field holds exactly one element.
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
  public class CreateLineCharge : GH_Component
  {
    public CreateLineCharge()
      : base("Line Charge", "LCharge", "Create a field due to a line charge", "Vector", "Field")
    {
    }

    protected override System.Drawing.Bitmap Icon { get { return global::FieldComponents.Properties.Resources.Component_LineCharge_24x24; } }
    public override GH_Exposure Exposure { get { return GH_Exposure.primary; } }
    public override Guid ComponentGuid { get { return new Guid("{8CC9EB88-26A7-4baa-A896-13E5FC12416A}"); } }

    protected override void RegisterInputParams(GH_InputParamManager pManager)
    {
      pManager.AddLineParameter("Line", "L", "Geometry of line segment charge", GH_ParamAccess.item);
      pManager.AddNumberParameter("Charge", "C", "Charge of point object", GH_ParamAccess.item, 1);
      pManager.AddBoxParameter("Bounds", "B", "Optional bounds for the field", GH_ParamAccess.item);

      pManager[2].Optional = true;
    }

    protected override void RegisterOutputParams(GH_OutputParamManager pManager)
    {
      pManager.AddFieldParameter("Field", "F", "Field due to line charge", GH_ParamAccess.item);
    }

    protected override void SolveInstance(IGH_DataAccess DA)
    {
      Line segment = Line.Unset;      
      // Starting at NaN means a charge that never gets a real value fails the IsValidDouble check
      // below, which ends the solve with no output.
      double charge = double.NaN;
      Box bounds = Box.Unset;
      
      if (!DA.GetData(0, ref segment)) return;
      if (!DA.GetData(1, ref charge)) return;
      // Bounds is optional, so a missing value is not treated as a failure and bounds stays
      // Box.Unset.
      DA.GetData(2, ref bounds);

      if (!RhinoMath.IsValidDouble(charge)) return;
      
      var comp = new GH_LineCharge();
      comp.Segment = segment;
      comp.Charge = charge;

      // Limiting is switched on only for a valid box; Box.Unset from a missing input is not valid,
      // so the charge then acts without limits.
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
