/*
 * Combines several fields into one by copying every element of every input field, in list order,
 * into a new field.
 */
using System;
using System.Collections.Generic;
using System.Drawing;

using Rhino.Geometry;

using Grasshopper.Kernel;
using Grasshopper.Kernel.Data;
using Grasshopper.Kernel.Types;

using Rhino.Display;
using Rhino.Collections;

namespace FieldComponents
{
  public class MergeFields : GH_Component
  {
    public MergeFields()
      : base("Merge Fields", "MergeF", "Merge a collection of fields into one", "Vector", "Field")
    {
    }

    protected override System.Drawing.Bitmap Icon { get { return global::FieldComponents.Properties.Resources.Component_MergeField_24x24; } }
    public override GH_Exposure Exposure { get { return GH_Exposure.secondary; } }
    public override Guid ComponentGuid { get { return new Guid("{D9A6FBD2-2E9F-472e-8147-33BF0233A115}"); } }

    protected override void RegisterInputParams(GH_InputParamManager pManager)
    {
      pManager.AddFieldParameter("Fields", "F", "Fields to merge", GH_ParamAccess.list);
    }

    protected override void RegisterOutputParams(GH_OutputParamManager pManager)
    {
      pManager.AddFieldParameter("Field", "F", "Merged field", GH_ParamAccess.item);
    }

    protected override void SolveInstance(IGH_DataAccess DA)
    {
      List<GH_Field> innerfields = new List<GH_Field>();
      if (!DA.GetDataList(0, innerfields)) return;

      GH_Field final = new GH_Field();
      // Elements are added through Duplicate rather than directly. Repeats are kept, so an element
      // present in two input fields appears twice.
      foreach(var field in innerfields)
        foreach(var element in field.Elements)
          final.Elements.Add(element.Duplicate());
      
      // The merged field is output even when the input fields held no elements.
      DA.SetData(0, final);
    }
  }
}
