/*
 * Samples a field at one point and outputs both the vector found there and its length. The field
 * itself does the evaluation through TensorAt. This component only checks the result and splits it
 * across the two outputs.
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
  /// <summary>
  /// Component to evaluate a field at a point
  /// </summary>
  public class EvaluateField : GH_Component
  {
    /// <summary>
    /// Initializes a new instance of the EvaluateField class.
    /// </summary>
    public EvaluateField()
      : base("Evaluate Field", "EvF", "Evaluate a field at a point", "Vector", "Field")
    {
    }

    protected override System.Drawing.Bitmap Icon { get { return global::FieldComponents.Properties.Resources.Component_EvaluateField_24x24; } }
    public override GH_Exposure Exposure { get { return GH_Exposure.tertiary; } }
    public override Guid ComponentGuid { get { return new Guid("{A7C9F738-F8BD-4f64-8E7F-33341183E493}"); } }

    protected override void RegisterInputParams(GH_InputParamManager pManager)
    {
      pManager.AddFieldParameter("Field", "F", "Field to evaluate", GH_ParamAccess.item);
      pManager.AddPointParameter("Point", "P", "Point to evaluate at", GH_ParamAccess.item);
    }

    protected override void RegisterOutputParams(GH_OutputParamManager pManager)
    {
      pManager.AddVectorParameter("Tensor", "T", "Field tensor at sample location", GH_ParamAccess.item);
      pManager.AddNumberParameter("Strength", "S", "Field strength at sample location", GH_ParamAccess.item);
    }

    protected override void SolveInstance(IGH_DataAccess DA)
    {
      GH_Field field = null;
      if (!DA.GetData(0, ref field)) return;
      
      Point3d point = Point3d.Origin;
      if (!DA.GetData(1, ref point)) return;

      // Every element of the field contributes to the result through the field's own TensorAt.
      Vector3d value = field.TensorAt(point);
      // An invalid vector means the field could not produce a value at this point. Both outputs
      // are then set to null, and only a warning is raised rather than an error.
      if(!value.IsValid)
      {
        this.AddRuntimeMessage(GH_RuntimeMessageLevel.Warning, "Field could not be evaluated at the given location");
        DA.SetData(0, null);
        DA.SetData(1, null);
        return;
      }
      
      DA.SetData(0, value);
      // Strength is the vector's Euclidean length, so a tensor of (3, 4, 0) gives 5.
      DA.SetData(1, value.Length);
    }
  }
}
