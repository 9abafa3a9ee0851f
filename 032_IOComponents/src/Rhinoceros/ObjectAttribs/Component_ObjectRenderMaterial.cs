/*
 * Builds or splits an object render material attribute: a source saying whether the material comes
 * from the layer, the parent or the object, paired with a model render material. SolveInstance
 * takes the incoming attribute and replaces it when a source or material is supplied. It warns on
 * a source outside the enum, and otherwise writes the attribute with its source and material.
 * VariableParameterMaintenance gives the Source input named choices.
 */
namespace IOComponents.Rhinoceros.ObjectAttribs;

using System;
using Rhino.DocObjects;
using Grasshopper.Rhinoceros.Render;
using Grasshopper.Rhinoceros.Render.Params;
using Grasshopper.Kernel;
using Grasshopper.Kernel.Types;
using Grasshopper.Kernel.Parameters;

public class Component_ObjectRenderMaterial : ZuiComponent
{
  /// <summary>
  /// Array order is the read order in SolveInstance: attribute, source, material.
  /// </summary>
  static readonly ParamDefinition[] inputs =
  [
    new ParamDefinition(
      new Param_ObjectRenderMaterial
      {
        Name = "Object Material",
        NickName = "Om",
        Description = "Object Render Material",
        Optional = true
      },
      ParamRelevance.Primary
    ),
    new ParamDefinition(
      new Param_Integer
      {
        Name = "Source",
        NickName = "S",
        Description = $"Material Source:\r\n" +
                      $"{(int)ObjectMaterialSource.MaterialFromLayer:D}) By Layer\r\n" +
                      $"{(int)ObjectMaterialSource.MaterialFromObject:D}) By Object\r\n" +
                      $"{(int)ObjectMaterialSource.MaterialFromParent:D}) By Parent",
        Optional = true
      },
      ParamRelevance.Primary
    ),
    new ParamDefinition(
      new Param_ModelRenderMaterial
      {
        Name = "Material",
        NickName = "M",
        Description = "Model Material",
        Optional = true
      },
      ParamRelevance.Primary
    )
    ];

  static readonly ParamDefinition[] outputs =
  [
    new ParamDefinition(
      new Param_ObjectRenderMaterial
      {
        Name = "Object Material",
        NickName = "Om",
        Description = "Object Render Material"
      },
      ParamRelevance.Primary
    ),
    new ParamDefinition(
      new Param_Integer
      {
        Name = "Source",
        NickName = "S",
        Description = $"Material Source:\r\n" +
                      $"{(int)ObjectMaterialSource.MaterialFromLayer:D}) By Layer\r\n" +
                      $"{(int)ObjectMaterialSource.MaterialFromObject:D}) By Object\r\n" +
                      $"{(int)ObjectMaterialSource.MaterialFromParent:D}) By Parent"
      },
      ParamRelevance.Primary
    ),
    new ParamDefinition(
      new Param_ModelRenderMaterial
      {
        Name = "Material",
        NickName = "M",
        Description = "Model Material"
      },
      ParamRelevance.Primary
    )
    ];

  public override GH_Exposure Exposure => GH_Exposure.quarternary;
  public override Guid ComponentGuid => new Guid("{2846E179-728A-4146-B0CE-A33E7D591873}");

  protected override System.Drawing.Bitmap Icon => IOComponents.Properties.Resources.ObjectRenderMaterial_24x24;

  public Component_ObjectRenderMaterial() : base("Render Material", "Object Material", "Object render material attributes", ModuleOptions.ComponentsCategory, ModuleOptions.RenderAttributes) { }

  protected override ParamDefinition[] Inputs => inputs;

  protected override ParamDefinition[] Outputs => outputs;

  public override void VariableParameterMaintenance()
  {
    base.VariableParameterMaintenance();

    // The input is found by name; a negative index means no input has that name and the named
    // choices are not touched.
    var sourceIndex = Params.IndexOfInputParam("Source");
    if (sourceIndex >= 0)
    {
      var sourceParam = Params.Input[sourceIndex] as Param_Integer;
      if (sourceParam is not null)
      {
        // Clearing before adding rebuilds the three choices on every call rather than stacking
        // repeats.
        sourceParam.ClearNamedValues();
        sourceParam.AddNamedValue("By Layer", (int)ObjectMaterialSource.MaterialFromLayer);
        sourceParam.AddNamedValue("By Parent", (int)ObjectMaterialSource.MaterialFromParent);
        sourceParam.AddNamedValue("By Object", (int)ObjectMaterialSource.MaterialFromObject);
      }
    }
  }

  protected override void SolveInstance(IGH_DataAccess DA)
  {
    int index = 0;
    // Only a failed read of the incoming attribute ends the solve; the source and material reads
    // are judged afterwards just by being null or not.
    if (!TryGetData<ObjectRenderMaterial>(DA, inputs[index++].Param.Name, out var input)) return;
    TryGetData<ObjectMaterialSource>(DA, inputs[index++].Param.Name, out var source);
    TryGetData<ModelRenderMaterial>(DA, inputs[index++].Param.Name, out var material);

    // Either part supplied replaces the incoming attribute wholesale. A missing source becomes By
    // Object and a missing material becomes the default material, so an incoming By Layer
    // attribute plus a wired M comes out By Object with that material.
    if (source.HasValue || material is not null)
    {
      var id = source ?? ObjectMaterialSource.MaterialFromObject;
      input = new ObjectRenderMaterial.Value(id, material ?? ModelRenderMaterial.Default);
    }

    // A source integer that matches no enum member gets a warning, and the solve ends before any
    // output is written.
    if (input is not null && !Enum.IsDefined(typeof(ObjectMaterialSource), input.Source))
    {
      AddRuntimeMessage(GH_RuntimeMessageLevel.Warning, $"'{input.Source}' is not a valid drafting material source value");
      return;
    }

    index = 0;
    TrySetData(DA, outputs[index++].Param.Name, () => input);
    // Null-conditional reads let a missing attribute pass through as empty source and material
    // outputs.
    TrySetData(DA, outputs[index++].Param.Name, () => input?.Source);
    TrySetData(DA, outputs[index++].Param.Name, () => input?.Material);
  }
}
