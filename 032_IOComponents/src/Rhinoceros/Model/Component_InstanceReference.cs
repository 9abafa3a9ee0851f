/*
 * Builds or edits a block instance. An incoming Block Instance is duplicated and then given any
 * supplied Transform or Block Definition. With no incoming instance, a new one is made only when
 * both Transform and Block Definition arrive. Inputs are read by name in the order of the inputs
 * array and outputs are written in the order of the outputs array, so the arrays and the index
 * counters must stay aligned. When no instance results, no output is set.
 */
using Grasshopper.Kernel;
using Grasshopper.Kernel.Parameters;
using Grasshopper.Kernel.Types;
using Grasshopper.Rhinoceros.Model;
using Grasshopper.Rhinoceros.Model.Params;
using Rhino;
using Rhino.Geometry;
using System;
using System.Linq;

namespace IOComponents.Rhinoceros.Model
{
  public class Component_InstanceReference : ZuiComponent
  {
    #region properties
    //ID
    public override Guid ComponentGuid => new Guid("{6354d626-df14-488d-885d-ed51b2efe97f}");

    //Exposure
    public override GH_Exposure Exposure => GH_Exposure.secondary;

    //Icon
    protected override System.Drawing.Bitmap Icon => BitmapExtension.LoadSVG("InstanceReference");
    #endregion


    #region ZUI
    public Component_InstanceReference()
      : base("Model Block Instance", "Block Instance", "Block Instance", ModuleOptions.ComponentsCategory, ModuleOptions.ModelSubcategory)
    { }

    /// <summary>
    /// SolveInstance reads these by position through iAccess, so their order here fixes which value
    /// each read receives.
    /// </summary>
    static readonly ParamDefinition[] inputs =
    {
      new ParamDefinition(
        new Param_InstanceReference()
        {
          Name = "Block Instance",
          NickName = "Bi",
          Description = "Block Instance",
          Optional = true
        },
        ParamRelevance.Binding
      ),
      new ParamDefinition(
        new Param_Transform()
        {
          Name = "Transform",
          NickName = "T",
          Description = "Transform applied to Block Definition geometry\r\nPoint and Plane are also accepted.",
          Optional = true
        },
        ParamRelevance.Primary
      ),
      new ParamDefinition(
        new Param_ModelInstanceDefinition()
        {
          Name = "Block Definition",
          NickName = "Bd",
          Description = "Block Definition",
          Optional = true,
          Hidden = true
        },
        ParamRelevance.Primary
      ),
    };
    protected override ParamDefinition[] Inputs => inputs;

    static readonly ParamDefinition[] outputs =
    {
      new ParamDefinition
      (
        new Param_InstanceReference()
        {
          Name = "Block Instance",
          NickName = "Bi",
          Description = "Block Instance"
        },
        ParamRelevance.Binding
      ),
      new ParamDefinition
      (
        new Param_Transform()
        {
          Name = "Transform",
          NickName = "T",
          Description = "Transform applied to Block Definition geometry\r\nTransform converts also to Point and Plane."
        },
        ParamRelevance.Primary
      ),
      new ParamDefinition
      (
        new Param_ModelInstanceDefinition()
        {
          Name = "Block Definition",
          NickName = "Bd",
          Description = "Block Definition",
          Hidden = true
        },
        ParamRelevance.Primary
      ),
    };
    protected override ParamDefinition[] Outputs => outputs;
    #endregion


    #region solution
    protected override void SolveInstance(IGH_DataAccess DA)
    {
      // Access
      Int32 iAccess = 0;

      // Each read advances iAccess; a false result ends the solve before any output is set.
      if (!TryGetData(DA, inputs[iAccess++].Param.Name, out GH_InstanceReference iref)) { return; }

      if (!TryGetData(DA, inputs[iAccess++].Param.Name, out Transform? transform)) { return; }

      if (!TryGetData(DA, inputs[iAccess++].Param.Name, out ModelInstanceDefinition idef)) { return; }


      // Logic
      if (AnyHasValue(transform, idef))
      {
        // Duplicating leaves the incoming instance unchanged by the overrides below. A new
        // instance starts from Transform.Identity and needs both values: with a Transform but no
        // Block Definition and no Block Instance, iref stays null and nothing is output.
        iref = 
          // Duplicate the input Block Instance
          iref?.DuplicateInstanceReference() ??
          // Or create a new one from Transform and Block Definition
          (transform.HasValue && idef != null ? new GH_InstanceReference(Transform.Identity) : null);

        // And modify it
        if (iref != null)
        { 
          // Only supplied values override, so a missing Transform keeps the duplicated instance's
          // own transform.
          if (transform.HasValue)
            iref.ModelTransform = transform.Value;
          if (idef != null)
            iref.InstanceDefinition = idef;
        }
      }

      // Output
      if (iref != null)
      {
        Int32 iOutput = 0;

        TrySetData(DA, outputs[iOutput++].Param.Name, () => iref);
        // Both values come from the possibly modified iref, so they reflect the overrides applied
        // above.
        TrySetData(DA, outputs[iOutput++].Param.Name, () => iref.ModelTransform);
        TrySetData(DA, outputs[iOutput++].Param.Name, () => iref.InstanceDefinition);
      }
    }
    #endregion
  }
}
