/*
 * Builds or edits a Rhino emission render material from Grasshopper inputs, then reports the
 * material, its name, colour and intensity. SolveInstance reads the optional Material and Name
 * inputs and refuses to continue when neither is given or the name is rejected. It then copies the
 * input material's attributes and makes sure the render content is of the emission type. It writes
 * the "color" and "intensity" fields and rebuilds the model material. The outputs read the same
 * two field names back, and both parameter arrays are walked by position with i, so names and
 * order must agree.
 */
using System;
using System.Linq;

using Grasshopper.Kernel;
using Grasshopper.Kernel.Parameters;

using Grasshopper.Kernel.Types;

using Grasshopper.Rhinoceros.Render;
using Grasshopper.Rhinoceros.Render.Params;

using Rhino.DocObjects;
using Rhino.Render;

namespace IOComponents.Rhinoceros.Render;

public class Component_EmissionMaterial : ZuiComponent
{
  /// <summary>
  /// Material must stay first and Name second. The first TryGetData line reads these two by index
  /// and stops the solve if either read fails.
  /// </summary>
  private static readonly ParamDefinition[] inputs = new ParamDefinition[]
  {
    new ParamDefinition(new Param_ModelRenderMaterial() { Name = "Material", NickName = "M", Description = "The Rhino model material", Optional = true }, ParamRelevance.Binding),
    new ParamDefinition(new Param_String() { Name = "Name", NickName = "N", Description = "The name of the material", Optional = true }, ParamRelevance.Primary),
    new ParamDefinition(new Param_Colour() { Name = "Colour", NickName = "C", Description = "The colour of the material", Optional = true }, ParamRelevance.Primary),
    new ParamDefinition(new Param_Number() { Name = "Intensity", NickName = "I", Description = "The intensity of the emission material\r\n[0.0..∞)", Optional = true }, ParamRelevance.Primary)
  };

  private static readonly ParamDefinition[] outputs = new ParamDefinition[]
  {
    new ParamDefinition(new Param_ModelRenderMaterial() { Name = "Material", NickName = "M", Description = "The Rhino model material" }, ParamRelevance.Binding),
    new ParamDefinition(new Param_String() { Name = "Name", NickName = "N", Description = "The name of the material" }, ParamRelevance.Primary),
    new ParamDefinition(new Param_Colour() { Name = "Colour", NickName = "C", Description = "The colour of the material" }, ParamRelevance.Primary),
    new ParamDefinition(new Param_Number() { Name = "Intensity", NickName = "I", Description = "The intensity of the emission material\r\n[0.0..∞)" }, ParamRelevance.Primary),
  };

  public override GH_Exposure Exposure => GH_Exposure.secondary | GH_Exposure.obscure;

  public override Guid ComponentGuid => new Guid("{df526809-bb9f-457d-bf88-48bd129b04f1}");

  protected override System.Drawing.Bitmap Icon => Properties.Resources.RenderMaterial_Emission_24x24;

  public Component_EmissionMaterial() : base("Emission Material", "Emission Material", "Emission Material", ModuleOptions.ComponentsCategory, ModuleOptions.MaterialsSubcategory) { }

  protected override ParamDefinition[] Inputs => inputs;
  protected override ParamDefinition[] Outputs => outputs;

  protected override void SolveInstance(IGH_DataAccess DA)
  {
    int i = 0;
    if (!TryGetData(DA, inputs[i++].Param.Name, out ModelRenderMaterial material) || !TryGetData(DA, inputs[i++].Param.Name, out string Name))
      return;

    TryGetData(DA, inputs[i++].Param.Name, out System.Drawing.Color? Colour);
    TryGetData(DA, inputs[i++].Param.Name, out double? Intensity);

    // Reference comparison through object makes valid false only when both material and Name are
    // null.
    var valid = (object) material != (object) Name;
    if (Params.Input.Count > 1)
    {
      // With no Material and no Name, the warning is raised and nothing is output.
      if (!valid && (string.IsNullOrEmpty(Name) || Params.Input.Sum(x => x.VolatileDataCount) > 0))
      {
        AddRuntimeMessage(GH_RuntimeMessageLevel.Warning, "Assign a 'Name' to create a new material, or use the 'Material' input to modify an existing one.");
        return;
      }

      // A null Name bypasses validation and leaves the input material's name unchanged.
      if (Name != null && !ModelComponent.IsValidComponentName(Name))
      {
        AddRuntimeMessage(GH_RuntimeMessageLevel.Error, $"'{Name}' is not a valid material name.");
        return;
      }
    }

#pragma warning disable CA1062
    if (AnyHasValue(Name, Colour, Intensity))
    {
      // Copying the attributes of the input material preserves its existing settings. Without one,
      // empty attributes are filled in.
      var attributes = material?.ToAttributes() ?? new ModelRenderMaterial.Attributes();

      if (Name != null) attributes.Name = Name;
      // Missing content becomes a new emission material. Other content types are rebuilt as an
      // emission material, with MatchData carrying over whatever data matches.
      if (attributes.RenderMaterial == null)
        attributes.RenderMaterial = RenderContentType.NewContentFromTypeId(ContentUuids.EmissionMaterialType) as RenderMaterial;
      else if (attributes.RenderMaterial.TypeId != ContentUuids.EmissionMaterialType)
      {
        var temp = RenderContentType.NewContentFromTypeId(ContentUuids.EmissionMaterialType) as RenderMaterial;
        temp.MatchData(attributes.RenderMaterial);
        attributes.RenderMaterial = temp;
      }

      // The Grasshopper colour is converted to a Color4f before it is stored in the "color" field.
      if (Colour.HasValue) attributes.RenderMaterial?.Fields.Set("color", new Rhino.Display.Color4f(Colour.Value));
      // Intensity is clamped to 0 and above. For example, -2.5 is stored as 0.0, while 3.0 is
      // stored unchanged.
      if (Intensity.HasValue) attributes.RenderMaterial?.Fields.Set("intensity", Rhino.RhinoMath.Clamp(Intensity.Value, 0.0, double.MaxValue));

      // A result that is not a ModelRenderMaterial becomes null here, which skips every output
      // below.
      material = attributes.ToModelData() as ModelRenderMaterial;
    }
#pragma warning restore CA1062

    if (material != null)
    {
      i = 0;
      // When valid is false, only the Material output is null. The name, colour and intensity
      // still come from material.
      TrySetData(DA, outputs[i++].Param.Name, () => valid ? material : null);
      TrySetData(DA, outputs[i++].Param.Name, () => material.Name);
      // The ?. passes a missing colour field through as null instead of converting it.
      TrySetData(DA, outputs[i++].Param.Name, () => material.GetFieldValue<Rhino.Display.Color4f>("color")?.AsSystemColor());
      TrySetData(DA, outputs[i++].Param.Name, () => material.GetFieldValue<double>("intensity"));
    }
  }
}
