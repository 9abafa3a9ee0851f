/*
 * Merges object render attributes. An optional incoming render value is expanded into an
 * attributes record, and material, shadow casting, shadow receiving, texture mappings and mesh
 * settings each override their field only when supplied. The merged record then feeds every
 * output, so the outputs show the combined result rather than the raw inputs. Inputs and outputs
 * are read and written by stepping an index through their definition arrays, so array order must
 * match the order of the calls in SolveInstance.
 */
namespace IOComponents.Rhinoceros.ObjectAttribs;

using System;
using System.Linq;
using Rhino.DocObjects;
using Grasshopper.Rhinoceros;
using Grasshopper.Rhinoceros.Render;
using Grasshopper.Rhinoceros.Render.Params;
using Grasshopper.Rhinoceros.Params;
using Grasshopper.Kernel;
using Grasshopper.Kernel.Parameters;

public class Component_ObjectRenderAttributes : ZuiComponent
{
  /// <summary>
  /// Positions here must stay in step with the six reads in SolveInstance, which pair each name
  /// with a fixed type.
  /// </summary>
  static readonly ParamDefinition[] inputs =
  [
    new ParamDefinition(
      new Param_ObjectRender
      {
        Name = "Render",
        NickName = "R",
        Description = "Object Render Attributes",
        Optional = true
      },
      ParamRelevance.Binding
    ),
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
      new Param_Boolean
      {
        Name = "Casts Shadows",
        NickName = "Cs",
        Description = "Casts Shadows",
        Optional = true
      },
      ParamRelevance.Primary
    ),
    new ParamDefinition(
      new Param_Boolean
      {
        Name = "Receives Shadows",
        NickName = "Rs",
        Description = "Receives Shadows",
        Optional = true
      },
      ParamRelevance.Primary
    ),
    new ParamDefinition(
      new Param_ModelTextureMapping
      {
        Name = "Texture Mappings",
        NickName = "Tm",
        Description = "One or more Rhino texture mappings applied to the object",
        Access = GH_ParamAccess.list,
        Optional = true
      },
      ParamRelevance.Primary
    ),
    new ParamDefinition(
      new Param_ModelMeshingParameters
      {
        Name = "Mesh Settings",
        NickName = "Ms",
        Description = "Meshing Parameters",
        Optional = true
      },
      ParamRelevance.Secondary
    )
    ];

  /// <summary>
  /// Positions must match the six writes at the end of SolveInstance; Texture Mappings uses list
  /// access, matched by TrySetDataList there.
  /// </summary>
  static readonly ParamDefinition[] outputs =
  [
    new ParamDefinition(
      new Param_ObjectRender
      {
        Name = "Render",
        NickName = "R",
        Description = "Object Render Attributes"
      },
      ParamRelevance.Binding
    ),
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
      new Param_Boolean
      {
        Name = "Casts Shadows",
        NickName = "Cs",
        Description = "Casts Shadows"
      },
      ParamRelevance.Primary
    ),
    new ParamDefinition(
      new Param_Boolean
      {
        Name = "Receives Shadows",
        NickName = "Rs",
        Description = "Receives Shadows"
      },
      ParamRelevance.Primary
    ),
    new ParamDefinition(
      new Param_ModelTextureMapping
      {
        Name = "Texture Mappings",
        NickName = "Tm",
        Description = "One or more Rhino texture mappings applied to the object",
        Access = GH_ParamAccess.list,
        Hidden = true
      },
      ParamRelevance.Primary
    ),
    new ParamDefinition(
      new Param_ModelMeshingParameters
      {
        Name = "Mesh Settings",
        NickName = "Ms",
        Description = "Meshing Parameters"
      },
      ParamRelevance.Secondary
    )
    ];

  public override GH_Exposure Exposure => GH_Exposure.quarternary;
  public override Guid ComponentGuid => new Guid("{6c814c77-ec1b-44d6-bf5a-e637d4b34256}");

  protected override System.Drawing.Bitmap Icon => IOComponents.Properties.Resources.RenderAttributes_24x24;

  public Component_ObjectRenderAttributes() : base("Render Attributes", "Render", "Object render attributes", ModuleOptions.ComponentsCategory, ModuleOptions.ObjectRenderAttributes) { }

  protected override ParamDefinition[] Inputs => inputs;

  protected override ParamDefinition[] Outputs => outputs;

  protected override void SolveInstance(IGH_DataAccess DA)
  {
    int index = 0;
    // Only a failed read of the first input stops the solve; the other five are optional
    // overrides, later checked only for null.
    if (!TryGetData<ObjectRender>(DA, inputs[index++].Param.Name, out var input)) return;
    TryGetData(DA, inputs[index++].Param.Name, out ObjectRenderMaterial? material);
    TryGetData(DA, inputs[index++].Param.Name, out bool? casts);
    TryGetData(DA, inputs[index++].Param.Name, out bool? receives);
    TryGetDataList(DA, inputs[index++].Param.Name, out ModelTextureMapping[]? mappings);
    TryGetData(DA, inputs[index++].Param.Name, out ModelMeshingParameters mesh);

    // With no incoming render value, the record starts from the default of its type and the
    // overrides below are applied to that. With an incoming value, untouched fields keep what it
    // carried: an incoming record that casts and receives shadows, plus Rs = false, comes out
    // casting but not receiving.
    var attributes = input?.ToAttributes() ?? default;
    if (material is not null) attributes.Material = (ObjectRenderMaterial.Value)material;
    if (casts is not null) attributes.CastsShadows = casts;
    if (receives is not null) attributes.ReceivesShadows = receives;
    if (mesh is not null) attributes.MeshingParameters = mesh;
    // OfType drops null entries before the list is wrapped read-only. Any non-null array replaces
    // the incoming mappings with what survives the filter, so an array holding only nulls clears
    // them.
    if (mappings is not null) attributes.TextureMappings = mappings.OfType<ModelTextureMapping>().ToList().AsReadOnly();

    index = 0;
    // The lambdas read from the merged record, so each output reports the value after overrides,
    // not what was wired in.
    TrySetData(DA, outputs[index++].Param.Name, () => attributes);
    TrySetData(DA, outputs[index++].Param.Name, () => attributes.Material);
    TrySetData(DA, outputs[index++].Param.Name, () => attributes.CastsShadows);
    TrySetData(DA, outputs[index++].Param.Name, () => attributes.ReceivesShadows);
    // Mappings go out through the list setter to match the list access declared on this output.
    TrySetDataList(DA, outputs[index++].Param.Name, () => attributes.TextureMappings);
    TrySetData(DA, outputs[index++].Param.Name, () => attributes.MeshingParameters);
  }
}
