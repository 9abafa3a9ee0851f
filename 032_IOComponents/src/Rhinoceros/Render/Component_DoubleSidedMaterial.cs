/*
 * Builds or edits a Rhino double-sided render material from Grasshopper inputs, then reports the
 * material, its name and its front and back children. SolveInstance first reads the optional
 * Material and Name inputs and checks that at least one is given and that the name is acceptable.
 * It then copies the input material's attributes and, if needed, swaps its render content for a
 * double-sided type. Next it sets the children and turns the attributes back into model data. The
 * inputs and outputs arrays are read by position through the counter i, so their order and the
 * order of the reads must stay aligned.
 */
using System;
using System.Linq;

using Grasshopper.Kernel;
using Grasshopper.Kernel.Parameters;

using Grasshopper.Rhinoceros.Render;
using Grasshopper.Rhinoceros.Render.Params;

using Rhino.DocObjects;
using Rhino.Render;

namespace IOComponents.Rhinoceros.Render;

public class Component_DoubleSidedMaterial : ZuiComponent
{
  /// <summary>
  /// Material must stay first and Name second. The first TryGetData line reads them by index and
  /// returns early if either read fails.
  /// </summary>
  private static readonly ParamDefinition[] inputs = new ParamDefinition[]
  {
    new ParamDefinition(new Param_ModelRenderMaterial() { Name = "Material", NickName = "M", Description = "The Rhino model material", Optional = true }, ParamRelevance.Binding),
    new ParamDefinition(new Param_String() { Name = "Name", NickName = "N", Description = "The name of the material", Optional = true }, ParamRelevance.Primary),
    new ParamDefinition(new Param_ModelRenderMaterial() { Name = "Front", NickName = "F", Description = "The material to use on the front of the double sided material", Optional = true }, ParamRelevance.Primary),
    new ParamDefinition(new Param_ModelRenderMaterial() { Name = "Back", NickName = "B", Description = "The material to use on the back of the double sided material", Optional = true }, ParamRelevance.Primary)
  };

  private static readonly ParamDefinition[] outputs = new ParamDefinition[]
  {
    new ParamDefinition(new Param_ModelRenderMaterial() { Name = "Material", NickName = "M", Description = "The Rhino model material" }, ParamRelevance.Binding),
    new ParamDefinition(new Param_String() { Name = "Name", NickName = "N", Description = "The name of the material" }, ParamRelevance.Primary),
    new ParamDefinition(new Param_ModelRenderMaterial() { Name = "Front", NickName = "F", Description = "The material to use on the front of the double sided material" }, ParamRelevance.Primary),
    new ParamDefinition(new Param_ModelRenderMaterial() { Name = "Back", NickName = "B", Description = "The material to use on the back of the double sided material" }, ParamRelevance.Primary),
  };

  public override GH_Exposure Exposure => GH_Exposure.secondary | GH_Exposure.obscure;

  public override Guid ComponentGuid => new Guid("{aea8caf9-eb7f-433e-b7c0-922f195aabad}");

  protected override System.Drawing.Bitmap Icon => Properties.Resources.RenderMaterial_DoubleSided_24x24;

  public Component_DoubleSidedMaterial() : base("Double Sided Material", "Double Sided Material", "Double Sided Material", ModuleOptions.ComponentsCategory, ModuleOptions.MaterialsSubcategory) { }

  protected override ParamDefinition[] Inputs => inputs;
  protected override ParamDefinition[] Outputs => outputs;

  protected override void SolveInstance(IGH_DataAccess DA)
  {
    int i = 0;
    if (!TryGetData(DA, inputs[i++].Param.Name, out ModelRenderMaterial material) || !TryGetData(DA, inputs[i++].Param.Name, out string Name))
      return;

    TryGetData(DA, inputs[i++].Param.Name, out ModelRenderMaterial front);
    TryGetData(DA, inputs[i++].Param.Name, out ModelRenderMaterial back);

    // Casting both to object compares references, so valid is false only when both material and
    // Name are null. For example, a Name of "Glass" with no Material gives true.
    var valid = (object) material != (object) Name;
    // These checks run only when the component shows more than one input.
    if (Params.Input.Count > 1)
    {
      if (!valid && (string.IsNullOrEmpty(Name) || Params.Input.Sum(x => x.VolatileDataCount) > 0))
      {
        AddRuntimeMessage(GH_RuntimeMessageLevel.Warning, "Assign a 'Name' to create a new material, or use the 'Material' input to modify an existing one.");
        return;
      }

      // A null Name skips this check, and the existing name of the input material is then kept.
      if (Name != null && !ModelComponent.IsValidComponentName(Name))
      {
        AddRuntimeMessage(GH_RuntimeMessageLevel.Error, $"'{Name}' is not a valid material name.");
        return;
      }
    }

#pragma warning disable CA1062
    if (AnyHasValue(Name, front, back))
    {
      // Starting from the input material's attributes keeps its other settings. With no input
      // material, a blank attribute set is filled in instead.
      var attributes = material?.ToAttributes() ?? new ModelRenderMaterial.Attributes();

      if (Name != null) attributes.Name = Name;
      // Missing render content gets a new double-sided material. Content of another type is
      // replaced by a new double-sided one that MatchData fills from the old content, so shared
      // data carries over.
      if (attributes.RenderMaterial == null)
        attributes.RenderMaterial = RenderContentType.NewContentFromTypeId(ContentUuids.DoubleSidedMaterialType) as RenderMaterial;
      else if (attributes.RenderMaterial.TypeId != ContentUuids.DoubleSidedMaterialType)
      {
        var temp = RenderContentType.NewContentFromTypeId(ContentUuids.DoubleSidedMaterialType) as RenderMaterial;
        temp.MatchData(attributes.RenderMaterial);
        attributes.RenderMaterial = temp;
      }

      // The children are stored under the slot names "front" and "back". The outputs read them
      // back with GetChildMaterial using the same names, so the strings must match.
      if (front != null) attributes.RenderMaterial?.SetChild(front.ToRenderMaterial(), "front");
      if (back  != null) attributes.RenderMaterial?.SetChild(back.ToRenderMaterial(), "back");

      // The as cast yields null if the result is not a ModelRenderMaterial. In that case the
      // output block below writes nothing.
      material = attributes.ToModelData() as ModelRenderMaterial;
    }
#pragma warning restore CA1062

    if (material != null)
    {
      i = 0;
      // The Material output is null when valid is false. Name, Front and Back are still taken from
      // material.
      TrySetData(DA, outputs[i++].Param.Name, () => valid ? material : null);
      TrySetData(DA, outputs[i++].Param.Name, () => material.Name);
      TrySetData(DA, outputs[i++].Param.Name, () => material.GetChildMaterial("front"));
      TrySetData(DA, outputs[i++].Param.Name, () => material.GetChildMaterial("back"));
    }
  }
}
