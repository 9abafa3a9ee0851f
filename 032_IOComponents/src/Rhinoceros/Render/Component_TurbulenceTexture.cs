/*
 * A Grasshopper component that takes an optional existing render texture and optional turbulence
 * settings, and outputs a turbulence texture with its settings read back. SolveInstance reads the
 * inputs in array order, checks that a texture or a name was given, and stops with a message if
 * not. When any setting is supplied, it edits attributes taken from the incoming texture, or fresh
 * ones. A texture of another type is first swapped for a turbulence one. Every output is then
 * taken from the resulting texture, so the inputs and outputs arrays must keep matching orders.
 */
using System;
using System.Linq;
using Grasshopper.Kernel;
using Grasshopper.Kernel.Parameters;
using Grasshopper.Rhinoceros.Render;
using Grasshopper.Rhinoceros.Render.Params;
using Rhino;
using Rhino.DocObjects;
using Rhino.Render;
using IO = IOComponents.Properties.Resources;

namespace IOComponents.Rhinoceros.Render {
    public class Component_TurbulenceTexture : ZuiComponent {
      /// <summary>
      /// The order here is relied on: SolveInstance reads each input through an index that steps
      /// through this array, so moving an entry changes which value each read gets.
      /// </summary>
      private static readonly ParamDefinition[] inputs = new ParamDefinition[] {
        new ParamDefinition(new Param_ModelRenderTexture() { Name="Texture", NickName="T", Description="Texture", Optional = true }, ParamRelevance.Binding),
        new ParamDefinition(new Param_String() { Name="Name", NickName="N", Description="Name", Optional = true }, ParamRelevance.Primary),
        new ParamDefinition(new Param_ModelTextureSlot() { Name="Colour 1", NickName="C1", Description="The first colour of the turbulence texture", Optional = true }, ParamRelevance.Primary),
        new ParamDefinition(new Param_ModelTextureSlot() { Name="Colour 2", NickName="C2", Description="The second colour of the turbulence texture", Optional = true }, ParamRelevance.Primary),
        new ParamDefinition(new Param_Boolean() { Name="Swap Colours", NickName="Sc", Description="Swap colours", Optional = true }, ParamRelevance.Primary),
        new ParamDefinition(new Param_Boolean() { Name="Super Sample", NickName="Ss", Description="Super Sample", Optional = true }, ParamRelevance.Primary),
        new ParamDefinition(new Param_Number() { Name="Roughness", NickName="R", Description="Roughness [0.0..2.0]", Optional = true }, ParamRelevance.Primary),
        new ParamDefinition(new Param_Integer() { Name="Max Octaves", NickName="Mo", Description="Max Octaves [0..20]", Optional = true }, ParamRelevance.Primary),
        new ParamDefinition(new Param_Number() { Name="Gain", NickName="G", Description="Gain [0.0..1000.0]", Optional = true }, ParamRelevance.Primary),
      };

      /// <summary>
      /// Mirrors the inputs one for one and is written by the same stepping index, so both arrays
      /// must be reordered together.
      /// </summary>
      private static readonly ParamDefinition[] outputs = new ParamDefinition[] {
        new ParamDefinition(new Param_ModelRenderTexture { Name="Texture", NickName="T", Description="Texture" }, ParamRelevance.Binding),
        new ParamDefinition(new Param_String { Name="Name", NickName="N", Description="Name" }, ParamRelevance.Primary),
        new ParamDefinition(new Param_ModelTextureSlot { Name="Colour 1", NickName="C1", Description="The first colour of the turbulence texture" }, ParamRelevance.Primary),
        new ParamDefinition(new Param_ModelTextureSlot { Name="Colour 2", NickName="C2", Description="The second colour of the turbulence texture" }, ParamRelevance.Primary),
        new ParamDefinition(new Param_Boolean { Name="Swap Colours", NickName="Sc", Description="Swap colours" }, ParamRelevance.Primary),
        new ParamDefinition(new Param_Boolean { Name="Super Sample", NickName="Ss", Description="Super Sample" }, ParamRelevance.Primary),
        new ParamDefinition(new Param_Number { Name="Roughness", NickName="R", Description="Roughness [0.0..2.0]" }, ParamRelevance.Primary),
        new ParamDefinition(new Param_Integer { Name="Max Octaves", NickName="Mo", Description="Max Octaves [0..20]" }, ParamRelevance.Primary),
        new ParamDefinition(new Param_Number { Name="Gain", NickName="G", Description="Gain [0.0..1000.0]" }, ParamRelevance.Primary),
      };

    public override GH_Exposure Exposure => GH_Exposure.septenary | GH_Exposure.obscure;
    /// <summary>
    /// Grasshopper uses this GUID to identify the component type in saved definitions, so it has to
    /// stay fixed.
    /// </summary>
    public override Guid ComponentGuid => new Guid("{2ce01938-5969-4b22-bbd0-781eb2a04568}");

    protected override System.Drawing.Bitmap Icon => IO.RenderTurbulenceTexture_24x24;

    public Component_TurbulenceTexture()
    : base("Turbulence Texture", "Turbulence Texture",
        "Create a turbulence texture",
        ModuleOptions.ComponentsCategory, ModuleOptions.MaterialsSubcategory) {
    }

    protected override ParamDefinition[] Inputs { get => inputs; }

    protected override ParamDefinition[] Outputs { get => outputs; }

    protected override void SolveInstance(IGH_DataAccess DA) {
      int i = 0;
      // Solving stops only when the Texture read reports failure. The other reads go on
      // regardless, and the null checks further down treat a missing value as not given.
      if (!TryGetData<ModelRenderTexture>(DA, inputs[i++].Param.Name, out var texture)) { return; }
      TryGetData<string>(DA, inputs[i++].Param.Name, out var name);
      TryGetData<ModelTextureSlot>(DA, inputs[i++].Param.Name, out var colorOne);
      TryGetData<ModelTextureSlot>(DA, inputs[i++].Param.Name, out var colorTwo);
      TryGetData<bool>(DA, inputs[i++].Param.Name, out bool? swapColors);
      TryGetData<bool>(DA, inputs[i++].Param.Name, out bool? superSample);
      TryGetData<double>(DA, inputs[i++].Param.Name, out double? roughness);
      TryGetData<int>(DA, inputs[i++].Param.Name, out int? maxOctaves);
      TryGetData<double>(DA, inputs[i++].Param.Name, out double? gain);

      // True when a texture or a name arrived. It also decides whether the Texture output receives
      // the texture.
      var valid = texture is object || name is object;
      // These checks apply only when inputs other than Texture are present on the component.
      if (Params.Input.Count > 1) {
        if (!valid) {
          // Here the name is null because valid is false, so the condition holds: the component
          // warns and stops.
          if (string.IsNullOrEmpty(name) || Params.Input.Sum(x => x.VolatileDataCount) > 0) {
            AddRuntimeMessage(GH_RuntimeMessageLevel.Warning, "Assign a 'Name' to create a new texture, or use the 'Texture' input to modify an existing one.");
            return;
          }
        }

        // A name is validated only when one was supplied; an invalid name ends solving with an
        // error.
        if (name != null && !ModelComponent.IsValidComponentName(name)) {
          AddRuntimeMessage(GH_RuntimeMessageLevel.Error, $"'{name}' is not a valid texture name.");
          return;
        }
      }

      // With no setting given, the incoming texture is passed through untouched to the outputs.
      if (AnyHasValue(name, colorOne, colorTwo, superSample, swapColors, roughness, maxOctaves, gain)) {
        // Edits go to an attribute copy of the incoming texture, or to fresh attributes when none
        // was given, and the result replaces it.
        var attrs = texture?.ToAttributes() ?? new ModelRenderTexture.Attributes();
        if (name != null) { attrs.Name = name; }
        // Fresh attributes carry no content, so a new turbulence texture is created for them.
        if (attrs.RenderTexture is null) {
          attrs.RenderTexture = RenderContentType.NewContentFromTypeId(ContentUuids.TurbulenceTextureType) as RenderTexture;
        }
        else if (attrs.RenderTexture.TypeId != ContentUuids.TurbulenceTextureType) {
          // A texture of another type is replaced by new turbulence content. MatchData carries
          // over what it can from the old content before the swap.
          var newTexture = RenderContentType.NewContentFromTypeId(ContentUuids.TurbulenceTextureType) as RenderTexture;
          newTexture.MatchData(attrs.RenderTexture);
          attrs.RenderTexture = newTexture;
        }
        // Colour slots are applied to the child slots named color-one and color-two; a missing
        // slot input leaves that child as it was.
        colorOne?.ApplyToChildSlot(attrs.RenderTexture, "color-one", SlotType.Color);
        colorTwo?.ApplyToChildSlot(attrs.RenderTexture, "color-two", SlotType.Color);
        if (swapColors != null) { attrs.RenderTexture.Fields.Set("swap-colors", swapColors.Value); }
        if (superSample != null) { attrs.RenderTexture.Fields.Set("super-sample", superSample.Value); }
        // Values are clamped to the ranges given in the descriptions: roughness 3.5 becomes 2 and
        // -1 becomes 0. Max Octaves 25 becomes 20 and Gain 1500 becomes 1000.
        if (roughness != null) { attrs.RenderTexture.Fields.Set("roughness", RhinoMath.Clamp(roughness.Value, 0, 2)); }
        if (maxOctaves != null) { attrs.RenderTexture.Fields.Set("max-octaves", RhinoMath.Clamp(maxOctaves.Value, 0, 20)); }
        if (gain != null) { attrs.RenderTexture.Fields.Set("gain", RhinoMath.Clamp(gain.Value, 0, 1000)); }
        // The rebuilt texture replaces the input one, so the outputs below show the edited
        // version.
        texture = attrs.ToModelData() as ModelRenderTexture;
      }

      // Nothing is written when no texture exists, and every output stays empty.
      if (texture is object) {
        i = 0;
        // The outputs are filled by the same stepping index, reset to zero, in the order of the
        // outputs array.
        TrySetData(DA, outputs[i++].Param.Name, () => valid ? texture : null);
        // Each value is read back from the final texture and not from the inputs. Outputs
        // therefore show clamped numbers and any settings kept from the incoming texture.
        TrySetData(DA, outputs[i++].Param.Name, () => texture.Name);
        TrySetData(DA, outputs[i++].Param.Name, () => texture.GetTextureSlot("color-one"));
        TrySetData(DA, outputs[i++].Param.Name, () => texture.GetTextureSlot("color-two"));
        // The default passed in is null, so a field that cannot be read gives null rather than
        // false or zero.
        TrySetData(DA, outputs[i++].Param.Name, () => texture.GetFieldValue<bool>("swap-colors", default(bool?)));
        TrySetData(DA, outputs[i++].Param.Name, () => texture.GetFieldValue<bool>("super-sample", default(bool?)));
        TrySetData(DA, outputs[i++].Param.Name, () => texture.GetFieldValue<double>("roughness", default(double?)));
        TrySetData(DA, outputs[i++].Param.Name, () => texture.GetFieldValue<int>("max-octaves", default(int?)));
        TrySetData(DA, outputs[i++].Param.Name, () => texture.GetFieldValue<double>("gain", default(double?)));
      }
    }
  }
}
