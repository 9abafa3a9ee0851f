/*
 * Builds a marble render texture, either new or derived from an incoming texture, and outputs it
 * with its name, two colour slots and its marble settings. SolveInstance reads every input and,
 * when more inputs than Texture are present, requires a Texture or a Name and checks the name.
 * When any editable value is given, it starts from the incoming texture's attributes or from empty
 * ones. Content of another type is turned into a marble texture, each given value is written with
 * clamping, and the model texture is rebuilt. Outputs are then read back from the resulting
 * texture, so values not supplied as inputs come from it.
 */
using System;
using System.Drawing;
using System.Linq;

using Grasshopper.Kernel;
using Grasshopper.Kernel.Parameters;
using Grasshopper.Kernel.Types;
using Grasshopper.Rhinoceros;
using Grasshopper.Rhinoceros.Render;
using Grasshopper.Rhinoceros.Render.Params;

using Rhino.Render;

namespace IOComponents.Rhinoceros.Render
{
  public class Component_MarbleTexture : ZuiComponent
  {
    #region Inputs/Outputs

    private static readonly ParamDefinition[] inputs =
    {
      new ParamDefinition(new Param_ModelRenderTexture() { Name = "Texture", NickName = "T", Description = "Texture", Optional = true }, ParamRelevance.Binding),
      new ParamDefinition(new Param_String() { Name = "Name", NickName = "N", Description = "Name", Optional = true }, ParamRelevance.Primary),
      new ParamDefinition(new Param_ModelTextureSlot { Name = "Colour 1", NickName = "C1", Description = "The first colour of the marble texture", Optional = true }, ParamRelevance.Primary),
      new ParamDefinition(new Param_ModelTextureSlot { Name = "Colour 2", NickName = "C2", Description = "The second colour of the marble texture", Optional = true }, ParamRelevance.Primary),
      new ParamDefinition(new Param_Boolean { Name = "Swap Colours", NickName = "Sc", Description = "Swap colours", Optional = true }, ParamRelevance.Primary),
      new ParamDefinition(new Param_Boolean { Name = "Super Sample", NickName = "Ss", Description = "Super Sample", Optional = true }, ParamRelevance.Primary),
      new ParamDefinition(new Param_Number() { Name = "Size", NickName = "S", Description = "Size [0.01..∞)", Optional = true }, ParamRelevance.Primary),
      new ParamDefinition(new Param_Number() { Name = "Vein Width", NickName = "Vw", Description = "Vein Width [0.0..1.0]", Optional = true }, ParamRelevance.Primary),
      new ParamDefinition(new Param_Number() { Name = "Blur", NickName = "B", Description = "Blur [0.0..1.0]", Optional = true }, ParamRelevance.Primary),
      new ParamDefinition(new Param_Number() { Name = "Noise", NickName = "N", Description = "Noise [0.0..20.0]", Optional = true }, ParamRelevance.Primary),
    };

    private static readonly ParamDefinition[] outputs =
    {
      new ParamDefinition(new Param_ModelRenderTexture() { Name = "Texture", NickName = "T", Description = "Texture" }, ParamRelevance.Binding),
      new ParamDefinition(new Param_String() { Name = "Name", NickName = "N", Description = "Name" }, ParamRelevance.Primary),
      new ParamDefinition(new Param_ModelTextureSlot { Name = "Colour 1", NickName = "C1", Description = "The first colour of the marble texture" }, ParamRelevance.Primary),
      new ParamDefinition(new Param_ModelTextureSlot { Name = "Colour 2", NickName = "C2", Description = "The second colour of the marble texture" }, ParamRelevance.Primary),
      new ParamDefinition(new Param_Boolean { Name = "Swap Colours", NickName = "Sc", Description = "Swap colours" }, ParamRelevance.Primary),
      new ParamDefinition(new Param_Boolean { Name = "Super Sample", NickName = "Ss", Description = "Super Sample" }, ParamRelevance.Primary),
      new ParamDefinition(new Param_Number() { Name = "Size", NickName = "S", Description = "Size [0.01..∞)" }, ParamRelevance.Primary),
      new ParamDefinition(new Param_Number() { Name = "Vein Width", NickName = "Vw", Description = "Vein Width [0.0..1.0]" }, ParamRelevance.Primary),
      new ParamDefinition(new Param_Number() { Name = "Blur", NickName = "B", Description = "Blur [0.0..1.0]" }, ParamRelevance.Primary),
      new ParamDefinition(new Param_Number() { Name = "Noise", NickName = "N", Description = "Noise [0.0..20.0]" }, ParamRelevance.Primary),
    };

    public override GH_Exposure Exposure => GH_Exposure.septenary | GH_Exposure.obscure;
    public override Guid ComponentGuid => new Guid("EA45EA7E-800B-4E73-BE2B-7D48034BECCF");

    protected override Bitmap Icon => Properties.Resources.RenderMarbleTexture_24x24;

    #endregion Inputs/Outputs

    public Component_MarbleTexture() : base("Marble Texture", "Marble Texture", "Create a marble texture", ModuleOptions.ComponentsCategory, ModuleOptions.MaterialsSubcategory) { }

    protected override ParamDefinition[] Inputs => inputs;
    protected override ParamDefinition[] Outputs => outputs;

    protected override void SolveInstance(IGH_DataAccess DA)
    {
      // Only a failed read of Texture ends the solve. texture can still be null afterwards, and
      // the code below handles that.
      if (!TryGetData(DA, inputs[0].Param.Name, out ModelRenderTexture texture)) return;

      // The results of these reads are ignored. Each variable is tested for null further down, and
      // a null value leaves that setting untouched.
      TryGetData(DA, inputs[1].Param.Name, out string name);

      TryGetData(DA, inputs[2].Param.Name, out ModelTextureSlot colour1);
      TryGetData(DA, inputs[3].Param.Name, out ModelTextureSlot colour2);

      TryGetData(DA, inputs[4].Param.Name, out bool? swap);
      TryGetData(DA, inputs[5].Param.Name, out bool? super);

      TryGetData(DA, inputs[6].Param.Name, out double? size);
      TryGetData(DA, inputs[7].Param.Name, out double? vein);

      TryGetData(DA, inputs[8].Param.Name, out double? blue);
      TryGetData(DA, inputs[9].Param.Name, out double? noise);

      // This compares references. A texture and a string are never the same object, so valid is
      // false only when both texture and name are null.
      bool valid = (object)texture != (object)name;

      // custom logic validation ------------------------------------------

      if (Params.Input.Count > 1)
      {
        // Validation runs only when more than the Texture input is present. Because valid is false
        // only when name is null, IsNullOrEmpty is then true, so the warning fires whenever
        // neither Texture nor Name is supplied.
        if (!valid && (string.IsNullOrEmpty(name) || Params.Input.Sum(x => x.VolatileDataCount) > 0))
        {
          AddRuntimeMessage(GH_RuntimeMessageLevel.Warning, "Assign a 'Name' to create a new texture, or use the 'Texture' input to modify an existing one.");
          return;
        }

        // A given name must pass IsValidComponentName before it is assigned to the texture.
        if (name is object && !Rhino.DocObjects.ModelComponent.IsValidComponentName(name))
        {
          AddRuntimeMessage(GH_RuntimeMessageLevel.Error, $"'{name}' is not a valid texture name.");
          return;
        }
      }

      // ------------------------------------------------------------------

      if (AnyHasValue(name, colour1, colour2, super, swap, size, vein, blue, noise))
      {
        // Starting from the incoming texture's attributes keeps its name and fields for every
        // input left empty. With no incoming texture, a blank Attributes object is filled in
        // instead.
        var attributes = texture?.ToAttributes() ?? new ModelRenderTexture.Attributes();

        if (name is object)
          attributes.Name = name;

        // derrive new content type or match previous
        if (attributes.RenderTexture is null)
        {
          // With no content yet, a marble texture is created from its content type id.
          attributes.RenderTexture = RenderContentType.NewContentFromTypeId(ContentUuids.MarbleTextureType) as RenderTexture;
        }
        else if (attributes.RenderTexture.TypeId != ContentUuids.MarbleTextureType)
        {
          // Content of another type is replaced by a new marble texture, and MatchData first
          // copies data from the previous texture into it.
          var newTexture = RenderContentType.NewContentFromTypeId(ContentUuids.MarbleTextureType) as RenderTexture; newTexture.MatchData(attributes.RenderTexture);

          attributes.RenderTexture = newTexture;
        }

        if (colour1 is object)
        {
          // A given colour slot is applied to the "color-one" child slot as a colour slot type.
          // "color-two" below is handled the same way.
          colour1.ApplyToChildSlot(attributes.RenderTexture, "color-one", SlotType.Color);
        }

        if (colour2 is object)
        {
          colour2.ApplyToChildSlot(attributes.RenderTexture, "color-two", SlotType.Color);
        }

        // Texture fields ---------------------------------------------------

        if (super != null) attributes.RenderTexture.Fields.Set("super-sample", super.Value);
        if (swap != null)  attributes.RenderTexture.Fields.Set("swap-colors",  swap.Value);
        // Each field is written only when its input is given. Values are clamped to the range
        // shown in the parameter description: size to at least 0.01, vein width and the "blur"
        // field to 0..1, noise to 0..20.
        if (size != null)  attributes.RenderTexture.Fields.Set("size",   Rhino.RhinoMath.Clamp(size.Value,  0.01, double.MaxValue));
        // For example, a vein width of 1.5 is stored as 1.0, a size of 0 as 0.01, and a noise of
        // 25 as 20.
        if (vein != null)  attributes.RenderTexture.Fields.Set("vein-width",   Rhino.RhinoMath.Clamp(vein.Value, 0d, 1d));
        if (blue != null)  attributes.RenderTexture.Fields.Set("blur", Rhino.RhinoMath.Clamp(blue.Value, 0d, 1d));
        if (noise != null) attributes.RenderTexture.Fields.Set("noise", Rhino.RhinoMath.Clamp(noise.Value, 0d, 20d));

        // ------------------------------------------------------------------

        texture = attributes.ToModelData() as ModelRenderTexture;
      }

      // texture is null here when, for instance, no Texture was given and no value reached the
      // block above, and then no output is written.
      if (texture != null)
      {
        // i walks the outputs in declaration order, so the TrySetData calls must stay in the same
        // order as the outputs array.
        int i = 0;

        TrySetData(DA, outputs[i++].Param.Name, () => valid ? texture : default);

        // This output and the ones after it are read back from the texture. They therefore report
        // stored values, including those kept from an incoming texture.
        TrySetData(DA, outputs[i++].Param.Name, () => texture.Name);

        TrySetData(DA, outputs[i++].Param.Name, () => texture.GetTextureSlot("color-one"));
        TrySetData(DA, outputs[i++].Param.Name, () => texture.GetTextureSlot("color-two"));

        TrySetData(DA, outputs[i++].Param.Name, () => texture.GetFieldValue<bool>("swap-colors"));
        TrySetData(DA, outputs[i++].Param.Name, () => texture.GetFieldValue<bool>("super-sample"));
        TrySetData(DA, outputs[i++].Param.Name, () => texture.GetFieldValue<double>("size"));

        TrySetData(DA, outputs[i++].Param.Name, () => texture.GetFieldValue<double>("vein-width"));
        TrySetData(DA, outputs[i++].Param.Name, () => texture.GetFieldValue<double>("blur"));
        TrySetData(DA, outputs[i++].Param.Name, () => texture.GetFieldValue<double>("noise"));
      }
    }
  }
}
