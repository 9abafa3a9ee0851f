/*
 * Builds or edits an Addition render texture, which adds two colour or texture slots together,
 * from optional Grasshopper inputs. SolveInstance reads the inputs in the order of the inputs
 * array and checks the name. If any editing input has a value, it copies the incoming texture into
 * attributes, creates an Addition texture if needed, writes the slots and flags, and turns the
 * result back into model data. The outputs are then filled in the order of the outputs array from
 * the resulting texture.
 */
using System;
using System.Drawing;
using System.Linq;
using Grasshopper.Kernel;
using Grasshopper.Kernel.Parameters;

using Rhino;
using Rhino.Render;
using Rhino.Runtime;

using Grasshopper.Rhinoceros.Render;
using Grasshopper.Rhinoceros.Render.Params;

using IOComponents.Properties;

namespace IOComponents.Rhinoceros.Render
{
  public class Component_AdditionTexture : ZuiComponent
  {
    public override GH_Exposure Exposure => GH_Exposure.senary | GH_Exposure.obscure;

    public override Guid ComponentGuid => new Guid("{6b6b994e-e47e-4987-af48-1756e721e438}");

    protected override Bitmap Icon => Resources.RenderAdditionTexture_24x24;

    public Component_AdditionTexture()
    : base("Addition Texture", "Addition Texture", "Add two colors (or textures) together to create a new texture", ModuleOptions.ComponentsCategory, ModuleOptions.MaterialsSubcategory)
    { }

    /// <summary>
    /// Order matters: SolveInstance reads these by incrementing an index, so reordering or
    /// inserting entries changes which variable each input fills.
    /// </summary>
    static readonly ParamDefinition[] inputs =
    {
      new ParamDefinition(new Param_ModelRenderTexture  { Name = "Texture",      NickName = "T",  Description = "Texture", Optional = true}, ParamRelevance.Binding),
      new ParamDefinition(new Param_String              { Name = "Name",         NickName = "N",  Description = "Name", Optional = true}, ParamRelevance.Primary),

      new ParamDefinition(new Param_ModelTextureSlot    { Name = "Colour 1",     NickName = "C1", Description = "The first colour of the additive texture", Optional = true }, ParamRelevance.Primary),
      new ParamDefinition(new Param_ModelTextureSlot    { Name = "Colour 2",     NickName = "C2", Description = "The second colour of the additive texture", Optional = true }, ParamRelevance.Primary),

      new ParamDefinition(new Param_Boolean             { Name = "Swap Colours", NickName = "Sc", Description = "Swap colours", Optional = true}, ParamRelevance.Primary),
      new ParamDefinition(new Param_Boolean             { Name = "Super Sample", NickName = "Ss", Description = "Super Sample", Optional = true}, ParamRelevance.Primary)
    };

    /// <summary>
    /// Kept parallel to inputs so each edited value can be read back through the output of the same
    /// position.
    /// </summary>
    static readonly ParamDefinition[] outputs =
    {
      new ParamDefinition(new Param_ModelRenderTexture { Name = "Addition Texture", NickName = "AT", Description = "Texture" }, ParamRelevance.Primary),
      new ParamDefinition(new Param_String             { Name = "Name",             NickName = "N",  Description = "Name" }, ParamRelevance.Primary),

      new ParamDefinition(new Param_ModelTextureSlot   { Name = "Colour 1",         NickName = "C1", Description = "The first colour of the additive texture" }, ParamRelevance.Primary),
      new ParamDefinition(new Param_ModelTextureSlot   { Name = "Colour 2",         NickName = "C2", Description = "The second colour of the additive texture" }, ParamRelevance.Primary),

      new ParamDefinition(new Param_Boolean            { Name = "Swap Colours",     NickName = "Sc", Description = "Swap colours" }, ParamRelevance.Primary),
      new ParamDefinition(new Param_Boolean            { Name = "Super Sample",     NickName = "Ss", Description = "Super Sample" }, ParamRelevance.Primary)
    };

    protected override ParamDefinition[] Inputs => inputs;
    protected override ParamDefinition[] Outputs => outputs;

    protected override void SolveInstance(IGH_DataAccess DA)
    {
      ModelRenderTexture texture;
      var idx = 0;
      // If the Texture input cannot be read, the whole solve stops and no outputs are set.
      if (!TryGetData(DA, inputs[idx++].Param.Name, out texture)) return;

      string name;
      TryGetData(DA, inputs[idx++].Param.Name, out name);

      ModelTextureSlot colorOne;
      TryGetData(DA, inputs[idx++].Param.Name, out colorOne);

      ModelTextureSlot colorTwo;
      TryGetData(DA, inputs[idx++].Param.Name, out colorTwo);

      bool? swapColors;
      TryGetData(DA, inputs[idx++].Param.Name, out swapColors);

      bool? superSample;
      TryGetData(DA, inputs[idx++].Param.Name, out superSample);

      // The comparison is by reference between different types, so valid is false only when both
      // texture and name are null.
      var valid = (object) texture != name; //validity check when an external texture is provided

      // The name checks run only when more than the Texture input is shown on the component.
      if (Params.Input.Count > 1)
      {
        if (!valid) //add a warning if texture (in=out) but lacking a nickname
        {
          // Inside this branch name is always null, so this condition always holds and the warning
          // always fires.
          if ((string.IsNullOrEmpty(name) || Params.Input.Sum(x => x.VolatileDataCount) > 0))
          {
            AddRuntimeMessage(GH_RuntimeMessageLevel.Warning, "Assign a 'Name' to create a new texture, or use the 'Texture' input to modify an existing one.");
            return; //warn and abort
          }
        }
        //if the texture's nickname has an invalid character, abort
        if (name != null && !Rhino.DocObjects.ModelComponent.IsValidComponentName(name))
        {
          AddRuntimeMessage(GH_RuntimeMessageLevel.Error, "'" + name + "' is not a valid texture name.");
          return;
        }
      }

      // When no editing input has a value, the incoming texture passes through unchanged.
      if (AnyHasValue(name, colorOne, colorTwo, superSample, swapColors))
      {
        // Starts from the incoming texture's attributes, or from empty attributes when no texture
        // was given.
        var att = texture?.ToAttributes() ?? new ModelRenderTexture.Attributes();
        //check extra input
        if (name != null) att.Name = name; //no texture name check.
        //check current texture
        if (att.RenderTexture == null) //texture doesn't exist
        {
          // With no existing render texture, a blank Addition texture is created, so unset slots
          // and fields keep their defaults.
          att.RenderTexture = RenderContentType.NewContentFromTypeId(Rhino.Render.ContentUuids.AddTextureType) as RenderTexture;
        }
        else if (att.RenderTexture.TypeId != Rhino.Render.ContentUuids.AddTextureType)
        {
          // An existing texture of another type is replaced by a new Addition texture; MatchData
          // carries over whatever data the two types share.
          var rt = RenderContentType.NewContentFromTypeId(ContentUuids.AddTextureType) as RenderTexture; //texture type different from selection
          rt.MatchData(att.RenderTexture);
          att.RenderTexture = rt;
        }
        //finally, set the inputs
        if (colorOne != null) colorOne.ApplyToChildSlot(att.RenderTexture, "color-one", slotType: SlotType.Color);
        if (colorTwo != null) colorTwo.ApplyToChildSlot(att.RenderTexture, "color-two", slotType: SlotType.Color);
        if (superSample.HasValue) att.RenderTexture.Fields.Set("super-sample", superSample.Value);
        if (swapColors.HasValue) att.RenderTexture.Fields.Set("swap-colors", swapColors.Value);

        // The edited attributes become a new texture value, and the outputs below read from it.
        texture = att.ToModelData() as ModelRenderTexture; //update
      }

      if (texture != null)
      {
        idx = 0;
        // The Texture output gets null when valid is false, while the remaining outputs still read
        // from texture.
        TrySetData(DA, outputs[idx++].Param.Name, () => valid ? texture : null);
        TrySetData(DA, outputs[idx++].Param.Name, () => texture.Name);
        TrySetData(DA, outputs[idx++].Param.Name, () => texture.GetTextureSlot("color-one"));
        TrySetData(DA, outputs[idx++].Param.Name, () => texture.GetTextureSlot("color-two"));
        // Swap and super-sample are read back as booleans from the texture's fields, not echoed
        // from the inputs.
        TrySetData(DA, outputs[idx++].Param.Name, () => texture.GetFieldValue<bool>("swap-colors"));
        TrySetData(DA, outputs[idx++].Param.Name, () => texture.GetFieldValue<bool>("super-sample"));
      }
    }
  }
}
