/*
 * Builds a checker-pattern render texture, either new from a name or by editing a texture passed
 * in. SolveInstance reads the inputs by position and edits a copy of the texture's attributes.
 * GetTypeIdFromDimension chooses between the 2D and 3D checker content types, and the colour slots
 * and boolean fields are written onto that content. The outputs then report the result, with
 * GetDimensionFromTypeId turning the content type back into a number. The input and output tables
 * are static arrays, filled by the static constructor in the other part of the class.
 */
using System;

using System.Drawing;
using System.Linq;

using Grasshopper.Kernel;

using Grasshopper.Kernel.Parameters;

using Grasshopper.Rhinoceros.Render;
using Grasshopper.Rhinoceros.Render.Params;

using Rhino;
using Rhino.DocObjects;
using Rhino.Render;

using IOComponents.Properties;

namespace IOComponents.Rhinoceros.Render
{
  public partial class Component_CheckerTexture : ZuiComponent
  {
    /// <summary>
    /// Static, so all instances share one table, and SolveInstance reads the inputs in the table's
    /// index order.
    /// </summary>
    readonly static ParamDefinition[] inputs;
    readonly static ParamDefinition[] outputs;

    public override GH_Exposure Exposure => GH_Exposure.septenary | GH_Exposure.obscure;
    /// <summary>
    /// The GUID identifies this component type in saved definitions, so it must stay fixed.
    /// </summary>
    public override Guid ComponentGuid => new ("{e7a2e1e0-779f-4b43-bc99-04b102d31ec4}");
    protected override Bitmap Icon => Resources.RenderCheckerTexture_24x24;

    public Component_CheckerTexture()
      : base
      (
        name: "Checker Texture",
        nickname: "Checker",
        description: "Create a 2D or 3D checker pattern texture",
        category: ModuleOptions.ComponentsCategory,
        subCategory: ModuleOptions.MaterialsSubcategory
      )
    { }

    protected override ParamDefinition[] Inputs => inputs;
    protected override ParamDefinition[] Outputs => outputs;

    protected override void SolveInstance(IGH_DataAccess DA)
    {
      // i steps through the inputs table, so the reads below must keep the same order as its
      // entries.
      var i = 0;
      if (!TryGetData(DA, inputs[i++].Param.Name, out ModelRenderTexture inputTexture))
        return;

      TryGetData(DA, inputs[i++].Param.Name, out string name);
      TryGetData(DA, inputs[i++].Param.Name, out int? dimension);
      TryGetData(DA, inputs[i++].Param.Name, out ModelTextureSlot colorOne);
      TryGetData(DA, inputs[i++].Param.Name, out ModelTextureSlot colorTwo);
      TryGetData(DA, inputs[i++].Param.Name, out bool? swapColours);
      TryGetData(DA, inputs[i++].Param.Name, out bool? superSample);
      TryGetData(DA, inputs[i++].Param.Name, out bool? remapTiling);

      // A texture can come only from an existing texture or from a new name.
      var valid = inputTexture is not null || name is not null;


      if (Params.Input.Count > 1)
      {
        // With neither texture nor name, warn only if some input holds data, so an untouched
        // component stays quiet.
        if (!valid && Params.Input.Sum(x => x.VolatileDataCount) > 0)
        {
          AddRuntimeMessage(GH_RuntimeMessageLevel.Warning, "Assign a 'Name' to create a new texture, or use the 'Texture' input to modify an existing one.");
          return;
        }

        if (name is not null && !ModelComponent.IsValidComponentName(name))
        {
          AddRuntimeMessage(GH_RuntimeMessageLevel.Error, $"'{name}' is not a valid texture name.");
          return;
        }
      }

      // Attributes are rebuilt only when some editing input holds a value; otherwise the input
      // texture goes straight to the outputs unchanged.
      if (AnyHasValue(name, dimension, colorOne, colorTwo, swapColours, superSample, remapTiling))
      {
        var typeId = GetTypeIdFromDimension(inputTexture, dimension);
        // Edits attributes taken from the input texture, or blank ones when there is none, and
        // turns them back into a texture at the end of the block.
        var attributes = inputTexture?.ToAttributes() ?? new ModelRenderTexture.Attributes();

        if (name is not null)
          attributes.Name = name;

        if (attributes.RenderTexture is null)
          attributes.RenderTexture = RenderContentType.NewContentFromTypeId(typeId) as RenderTexture;

        else if (attributes.RenderTexture.TypeId != typeId)
        {
          // Switching between 2D and 3D needs new content of the other type, and MatchData is
          // given the old content to take its data from.
          var newTextureContent = RenderContentType.NewContentFromTypeId(typeId) as RenderTexture;
          newTextureContent.MatchData(attributes.RenderTexture);
          attributes.RenderTexture = newTextureContent;
        }

        // These string keys are read back under the same names on the outputs, so a key changed
        // here must change there too.
        colorOne?.ApplyToChildSlot(attributes.RenderTexture, "color-one", SlotType.Color);
        colorTwo?.ApplyToChildSlot(attributes.RenderTexture, "color-two", SlotType.Color);

        // Each field is written only when its input holds a value, so an unset input keeps the
        // texture's current setting.
        if (superSample.HasValue)
          attributes.RenderTexture.Fields.Set("super-sample", superSample.Value);

        if (swapColours.HasValue)
          attributes.RenderTexture.Fields.Set("swap-colors", swapColours.Value);

        if (remapTiling.HasValue)
          attributes.RenderTexture.Fields.Set("remap-textures", remapTiling.Value);

        inputTexture = attributes.ToModelData() as ModelRenderTexture;
      }

      if (inputTexture is not null)
      {
        var y = 0;

        // The texture output stays empty when neither a texture nor a name was given.
        TrySetData(DA, outputs[y++].Param.Name, () => !valid ? null : inputTexture);
        TrySetData(DA, outputs[y++].Param.Name, () => inputTexture.Name);

        TrySetData(DA, outputs[y++].Param.Name, () => GetDimensionFromTypeId(inputTexture));
        TrySetData(DA, outputs[y++].Param.Name, () => inputTexture.GetTextureSlot("color-one"));
        TrySetData(DA, outputs[y++].Param.Name, () => inputTexture.GetTextureSlot("color-two"));
        TrySetData(DA, outputs[y++].Param.Name, () => inputTexture.GetFieldValue<bool>("swap-colors"));
        TrySetData(DA, outputs[y++].Param.Name, () => inputTexture.GetFieldValue<bool>("super-sample"));
        TrySetData(DA, outputs[y++].Param.Name, () => inputTexture.GetFieldValue<bool>("remap-textures"));
      }
    }

    /// <summary>
    /// Picks the checker content type for a requested dimension. The value is clamped to 2..3, so 0
    /// or 1 gives the 2D type and 5 gives 3D. With no dimension, the input texture's own type is
    /// kept, falling back to 2D when there is no texture.
    /// </summary>
    private static Guid GetTypeIdFromDimension(ModelRenderTexture texture, int? dimension)
    {
      var typeId = Guid.Empty;

      switch (dimension is int x ? RhinoMath.Clamp(x, 2, 3) : null as int?)
      {
        case 2: typeId = ContentUuids.Texture2DCheckerTextureType; break;
        case 3: typeId = ContentUuids.Texture3DCheckerTextureType; break;

        default: typeId = texture?.AsRenderTexture()?.TypeId ?? ContentUuids.Texture2DCheckerTextureType; break;
      }

      return typeId;
    }

    /// <summary>
    /// Returns 2 or 3 for the two checker types, and null when there is no texture or it has any
    /// other type.
    /// </summary>
    private static int? GetDimensionFromTypeId(ModelRenderTexture texture)
    {
      if (texture?.AsRenderTexture() is RenderTexture renderTexture)
      {
        if (renderTexture.TypeId == ContentUuids.Texture2DCheckerTextureType)
          return 2;

        if (renderTexture.TypeId == ContentUuids.Texture3DCheckerTextureType)
          return 3;
      }

      return null;
    }
  }
}
