/*
 * Splits a field into one field per element, so that each charge or force in a combined field can
 * be handled on its own.
 */
using System;
using System.Collections.Generic;
using System.Drawing;

using Rhino.Geometry;

using Grasshopper.Kernel;
using Grasshopper.Kernel.Data;
using Grasshopper.Kernel.Types;

namespace FieldComponents
{
  public class BreakField : GH_Component
  {
    /// <summary>
    /// Initializes a new instance of the BreakField class.
    /// </summary>
    public BreakField()
      : base("Break Field", "BreakF", "Break a field into individual elements", "Vector", "Field")
    {
    }

    protected override System.Drawing.Bitmap Icon { get { return global::FieldComponents.Properties.Resources.Component_BreakField_24x24; } }
    public override GH_Exposure Exposure { get { return GH_Exposure.secondary; } }
    public override Guid ComponentGuid { get { return new Guid("{B27D53BC-E713-475d-81FD-71CDD8DE2E58}"); } }

    protected override void RegisterInputParams(GH_InputParamManager pManager)
    {
      pManager.AddFieldParameter("Field", "F", "Field to break", GH_ParamAccess.item);
    }

    protected override void RegisterOutputParams(GH_OutputParamManager pManager)
    {
      pManager.AddFieldParameter("Fields", "F", "Elemental fields", GH_ParamAccess.list);
    }

    protected override void SolveInstance(IGH_DataAccess DA)
    {
      GH_Field field = null;
      if (!DA.GetData(0, ref field)) return;

      List<GH_Field> output = new List<GH_Field>();
      // Each element goes into a new single-element field, keeping the original order. The element
      // is added as is, without the Duplicate call that MergeFields makes. A field with no
      // elements yields an empty list.
      foreach(var element in field.Elements)
      {
        var f = new GH_Field();
        f.Elements.Add(element);
        output.Add(f);
      }

      DA.SetDataList(0, output);
    }
  }
}
