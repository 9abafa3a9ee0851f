/*
 * Creates a field holding one vector force whose only geometry is a line, optionally limited to a
 * box. The line is required, and without it the solve ends with no output. The result is a field
 * with a single element, ready to be merged with other fields.
 */
using System;
using System.Drawing;

using Rhino.Geometry;

using Grasshopper.Kernel;
using Grasshopper.Kernel.Data;
using Grasshopper.Kernel.Types;

using Rhino.Display;
using Rhino.Collections;

namespace FieldComponents
{
  public class CreateVectorForce : GH_Component
  {
    public CreateVectorForce()
      : base("Vector Force", "FVector", "Create a field due to a vector force", "Vector", "Field")
    {
    }

    protected override System.Drawing.Bitmap Icon { get { return global::FieldComponents.Properties.Resources.Component_VectorForce_24x24; } }
    public override GH_Exposure Exposure { get { return GH_Exposure.primary | GH_Exposure.obscure; } }
    public override Guid ComponentGuid { get { return new Guid("{D27CC1EA-9EF7-47bf-8EE2-C6662DA0E3D9}"); } }

    protected override void RegisterInputParams(GH_InputParamManager pManager)
    {
      pManager.AddLineParameter("Line", "L", "Geometry of line segment charge", GH_ParamAccess.item);      
      pManager.AddBoxParameter("Bounds", "B", "Optional bounds for the field", GH_ParamAccess.item);
      
      pManager[1].Optional = true;
    }

    protected override void RegisterOutputParams(GH_OutputParamManager pManager)
    {
      pManager.AddFieldParameter("Field", "F", "Field due to vector force", GH_ParamAccess.item);
    }

    protected override void SolveInstance(IGH_DataAccess DA)
    {
      Line chord = Line.Unset;      
      Box bounds = Box.Unset;
      
      if (!DA.GetData(0, ref chord)) return;
      DA.GetData(1, ref bounds);
      
      // The line is stored as the force's chord exactly as read, with no validity check on it.
      var comp = new GH_VectorForce();
      comp.Chord = chord;
      // Limiting is enabled only when a valid bounds box arrived; the Box.Unset left by a missing
      // input is not valid.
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
