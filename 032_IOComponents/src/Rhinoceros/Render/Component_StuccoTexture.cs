/*
 * Builds a new Rhino stucco render texture, or edits a copy of an incoming one, and reports its
 * settings back. SolveInstance reads the inputs in the order of the static inputs array. It stops
 * when neither a texture nor a name is given, or when the name is invalid. It then makes sure the
 * render content is a stucco texture and applies only the values that were supplied. The outputs
 * mirror the inputs and are read back from the resulting texture, so with no edits they simply
 * report the incoming texture's values.
 */
using System;
using System.Drawing;
using System.Linq;

using Grasshopper.Kernel;
using Grasshopper.Kernel.Parameters;

using Grasshopper.Rhinoceros;
using Grasshopper.Rhinoceros.Render;
using Grasshopper.Rhinoceros.Render.Params;

using Rhino;
using Rhino.DocObjects;

using Rhino.Render;

using IOComponents.Properties;

namespace IOComponents.Rhinoceros.Render
{
  public class Component_StuccoTexture : ZuiComponent
  {
    /// <summary>
    /// Every input is optional. SolveInstance reads them by position with index++, so reordering
    /// this array without reordering the reads there would feed values to the wrong setting.
    /// </summary>
    static readonly ParamDefinition[] inputs =
    {
          new ParamDefinition(new Param_ModelRenderTexture() { Name = "Texture", NickName = "T", Description = "Texture", Optional = true }, ParamRelevance.Binding)
        , new ParamDefinition(new Param_String() { Name = "Name", NickName = "N", Description = "Name", Optional = true }, ParamRelevance.Primary)
        , new ParamDefinition(new Param_ModelTextureSlot() { Name = "Colour 1", NickName = "C1", Description = "The first colour of the stucco texture", Optional = true }, ParamRelevance.Primary)
        , new ParamDefinition(new Param_ModelTextureSlot() { Name = "Colour 2", NickName = "C2", Description = "The second colour of the stucco texture", Optional = true }, ParamRelevance.Primary)
        , new ParamDefinition(new Param_Boolean() { Name = "Swap Colours", NickName = "Sc", Description = "Swap colours", Optional = true }, ParamRelevance.Primary)
        , new ParamDefinition(new Param_Boolean() { Name = "Super Sample", NickName = "Ss", Description = "Super Sample", Optional = true }, ParamRelevance.Primary)
        , new ParamDefinition(new Param_Number() { Name = "Size", NickName = "S", Description = "Size [0.01..∞)", Optional = true }, ParamRelevance.Primary)
        , new ParamDefinition(new Param_Number() { Name = "Thickness", NickName = "T", Description = "Thickness [0.0..1.0]", Optional = true }, ParamRelevance.Primary)
        , new ParamDefinition(new Param_Number() { Name = "Threshold", NickName = "Th", Description = "Threshold [0.0..1.0]", Optional = true }, ParamRelevance.Primary)
    };

    /// <summary>
    /// Mirrors the inputs one for one, so a texture passed in can be inspected. The order must
    /// match the index++ writes at the end of SolveInstance.
    /// </summary>
    static readonly ParamDefinition[] outputs =
    {
          new ParamDefinition(new Param_ModelRenderTexture() { Name = "Texture", NickName = "T", Description = "Texture" }, ParamRelevance.Binding)
        , new ParamDefinition(new Param_String() { Name = "Name", NickName = "N", Description = "Name" }, ParamRelevance.Primary)
        , new ParamDefinition(new Param_ModelTextureSlot() { Name = "Colour 1", NickName = "C1", Description = "The first colour of the stucco texture" }, ParamRelevance.Primary)
        , new ParamDefinition(new Param_ModelTextureSlot() { Name = "Colour 2", NickName = "C2", Description = "The second colour of the stucco texture" }, ParamRelevance.Primary)
        , new ParamDefinition(new Param_Boolean() { Name = "Swap Colours", NickName = "Sc", Description = "Swap colours" }, ParamRelevance.Primary)
        , new ParamDefinition(new Param_Boolean() { Name = "Super Sample", NickName = "Ss", Description = "Super Sample" }, ParamRelevance.Primary)
        , new ParamDefinition(new Param_Number() { Name = "Size", NickName = "S", Description = "Size [0.01..∞)" }, ParamRelevance.Primary)
        , new ParamDefinition(new Param_Number() { Name = "Thickness", NickName = "T", Description = "Thickness [0.0..1.0]" }, ParamRelevance.Primary)
        , new ParamDefinition(new Param_Number() { Name = "Threshold", NickName = "Th", Description = "Threshold [0.0..1.0]" }, ParamRelevance.Primary)
    };

    public override GH_Exposure Exposure => GH_Exposure.septenary | GH_Exposure.obscure;

    /// <summary>
    /// Grasshopper identifies saved component instances by this value, so it must not change.
    /// </summary>
    public override Guid ComponentGuid => new Guid("{1ec39350-524a-41db-9e14-c9181559f2f3}");

    protected override Bitmap Icon => Resources.RenderStuccoTexture_24x24;

    public Component_StuccoTexture()
    : base("Stucco Texture", "Stucco Texture", "Create a stucco texture", ModuleOptions.ComponentsCategory, ModuleOptions.MaterialsSubcategory) { }

    protected override ParamDefinition[] Inputs => inputs;
    protected override ParamDefinition[] Outputs => outputs;

    /// <summary>
    /// The Texture input is the base to edit. The remaining inputs override single fields, and any
    /// left empty keep the base texture's value.
    /// </summary>
    protected override void SolveInstance(IGH_DataAccess DA)
    {
      var index = 0;

      // If TryGetData reports failure for Texture, the solve ends with no outputs set.
      if (!TryGetData(DA, inputs[index++].Param.Name, out ModelRenderTexture texture))
        return;

      TryGetData(DA, inputs[index++].Param.Name, out string name);
      TryGetData(DA, inputs[index++].Param.Name, out ModelTextureSlot colour1);
      TryGetData(DA, inputs[index++].Param.Name, out ModelTextureSlot colour2);
      TryGetData(DA, inputs[index++].Param.Name, out bool? swapColours);
      TryGetData(DA, inputs[index++].Param.Name, out bool? superSample);
      TryGetData(DA, inputs[index++].Param.Name, out double? size);
      TryGetData(DA, inputs[index++].Param.Name, out double? thickness);
      TryGetData(DA, inputs[index++].Param.Name, out double? threshold);

      // A string and a texture can only be reference-equal when both are null, so valid is false
      // only when neither a texture nor a name was given.
      var valid = !ReferenceEquals(texture, name);

      // These checks only run when the zoomable UI shows more than the Texture input.
      if (Params.Input.Count > 1)
      {
        if (!valid && (string.IsNullOrEmpty(name) || Params.Input.Sum(x => x.VolatileDataCount) > 0))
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

      if (AnyHasValue(name, colour1, colour2, superSample, swapColours, size, thickness, threshold))
      {
        // Works on an attribute copy of the incoming texture, or on blank attributes when only a
        // name was given. The result is rebuilt as new model data below.
        var attributes = texture?.ToAttributes() ?? new ModelRenderTexture.Attributes();

        if (name is not null)
          attributes.Name = name;

        // A texture of another type is replaced by a new stucco texture. MatchData is called on it
        // with the old content so that settings the two types share carry over.
        if (attributes.RenderTexture == null)
          attributes.RenderTexture = RenderContentType.NewContentFromTypeId(ContentUuids.StuccoTextureType) as RenderTexture;
        else if (attributes.RenderTexture.TypeId != ContentUuids.StuccoTextureType)
        {
          var stuccoTexture = RenderContentType.NewContentFromTypeId(ContentUuids.StuccoTextureType) as RenderTexture;
          stuccoTexture.MatchData(attributes.RenderTexture);

          attributes.RenderTexture = stuccoTexture;
        }

        // Slots are only changed when a colour input was supplied. A null slot leaves the existing
        // colour as it is.
        colour1?.ApplyToChildSlot(attributes.RenderTexture, "color-one", SlotType.Color);
        colour2?.ApplyToChildSlot(attributes.RenderTexture, "color-two", SlotType.Color);

        if (superSample.HasValue)
          attributes.RenderTexture.Fields.Set("super-sample", superSample.Value);

        if (swapColours.HasValue)
          attributes.RenderTexture.Fields.Set("swap-colors", swapColours.Value);

        // Only negative sizes are corrected here: -2 becomes 0, while 0.005 passes through
        // unchanged.
        if (size.HasValue)
          attributes.RenderTexture.Fields.Set("size", RhinoMath.Clamp(size.Value, 0.0, double.MaxValue));

        // Thickness and threshold are clamped to the unit range, so 1.5 is stored as 1.0 and -0.2
        // as 0.0.
        if (thickness.HasValue)
          attributes.RenderTexture.Fields.Set("thickness", RhinoMath.Clamp(thickness.Value, 0.0, 1.0));

        if (threshold.HasValue)
          attributes.RenderTexture.Fields.Set("threshold", RhinoMath.Clamp(threshold.Value, 0.0, 1.0));

        // If the rebuilt model data is not a ModelRenderTexture, texture becomes null and no
        // outputs are set.
        texture = attributes.ToModelData() as ModelRenderTexture;
      }

      if (texture is not null)
      {
        index = 0;

        // Outputs are passed as delegates. Each field is read back from the final texture, with
        // null when the field is absent.
        TrySetData(DA, outputs[index++].Param.Name, () => valid ? texture : null);
        TrySetData(DA, outputs[index++].Param.Name, () => texture.Name);
        TrySetData(DA, outputs[index++].Param.Name, () => texture.GetTextureSlot("color-one"));
        TrySetData(DA, outputs[index++].Param.Name, () => texture.GetTextureSlot("color-two"));
        TrySetData(DA, outputs[index++].Param.Name, () => texture.GetFieldValue<bool>("swap-colors", default(bool?)));
        TrySetData(DA, outputs[index++].Param.Name, () => texture.GetFieldValue<bool>("super-sample", default(bool?)));
        TrySetData(DA, outputs[index++].Param.Name, () => texture.GetFieldValue<double>("size", default(double?)));
        TrySetData(DA, outputs[index++].Param.Name, () => texture.GetFieldValue<double>("thickness", default(double?)));
        TrySetData(DA, outputs[index++].Param.Name, () => texture.GetFieldValue<double>("threshold", default(double?)));
      }
    }
  }
}
