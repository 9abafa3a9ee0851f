/*
 * Builds a new granite render texture or edits an existing one as a Grasshopper component.
 * SolveInstance reads the inputs with a running index in the order of the static inputs array, and
 * it stops early if there are naming problems. When any property input has a value, it rebuilds
 * the texture from its attributes, making it a granite texture if needed and writing the slots and
 * clamped fields. It then reads each value back from the resulting texture into the outputs, using
 * a second running index in the order of the outputs array.
 */
using System;
using System.Linq;
using System.Drawing;
using Rhino;
using Rhino.DocObjects;
using Rhino.Render;
using Grasshopper;
using Grasshopper.Kernel;
using Grasshopper.Kernel.Types;
using Grasshopper.Kernel.Parameters;
using Grasshopper.Rhinoceros.Render;
using Grasshopper.Rhinoceros.Render.Params;

namespace IOComponents.Rhinoceros.Render {
  public class Component_GraniteTexture : ZuiComponent {
    public override GH_Exposure Exposure => GH_Exposure.septenary | GH_Exposure.obscure;

    /// <summary>
    /// Grasshopper uses this GUID to identify the component type in saved definitions, so it must
    /// stay fixed.
    /// </summary>
    public override Guid ComponentGuid => new Guid("{e1076f15-2694-49af-aba0-894548fc5339}");

    protected override Bitmap Icon => Properties.Resources.RenderGraniteTexture_24x24;

    public Component_GraniteTexture() : base("Granite Texture", "Granite Texture",
      "Create a granite texture", ModuleOptions.ComponentsCategory, ModuleOptions.MaterialsSubcategory) {
    }

    /// <summary>
    /// Order matters: SolveInstance reads these with inputs[i++], so reordering, adding or removing
    /// entries here must be matched there. Lookups go by Name, which is why two entries can both
    /// carry the NickName "Ss".
    /// </summary>
    private static readonly ParamDefinition[] inputs = {
      new ParamDefinition(new Param_ModelRenderTexture() {
        Name = "Texture",
        NickName = "T",
        Description = "Texture",
        Optional = true
      }, ParamRelevance.Binding),

      new ParamDefinition(new Param_String() {
        Name = "Name",
        NickName = "N",
        Description = "Name",
        Optional = true
      }, ParamRelevance.Primary),

      new ParamDefinition(new Param_ModelTextureSlot() {
        Name = "Colour 1",
        NickName = "C1",
        Description = "The first colour of the granite texture",
        Optional = true
      }, ParamRelevance.Primary),

      new ParamDefinition(new Param_ModelTextureSlot() {
        Name = "Colour 2",
        NickName = "C2",
        Description = "The second colour of the granite texture",
        Optional = true
      }, ParamRelevance.Primary),

      new ParamDefinition(new Param_Boolean() {
        Name = "Swap Colours",
        NickName = "Sc",
        Description = "Swap colours",
        Optional = true
      }, ParamRelevance.Primary),

      new ParamDefinition(new Param_Boolean() {
        Name = "Super Sample",
        NickName = "Ss",
        Description = "Super Sample",
        Optional = true
      }, ParamRelevance.Primary),

      new ParamDefinition(new Param_Number() {
        Name = "Size",
        NickName = "S",
        Description = "Size [0.01..2.0]",
        Optional = true
      }, ParamRelevance.Primary),

      new ParamDefinition(new Param_Number() {
        Name = "Spot Size",
        NickName = "Ss",
        Description = "Spot Size [0.0..1.0]",
        Optional = true
      }, ParamRelevance.Primary),

      new ParamDefinition(new Param_Number() {
        Name = "Blending",
        NickName = "B",
        Description = "Blending [0.0..1.0]",
        Optional = true
      }, ParamRelevance.Primary),
    };

    /// <summary>
    /// Mirrors the inputs so the component can also take an existing texture apart. SolveInstance
    /// fills these with outputs[j++] in this exact order.
    /// </summary>
    private static readonly ParamDefinition[] outputs = {
      new ParamDefinition(new Param_ModelRenderTexture()
      {
        Name = "Texture",
        NickName = "T",
        Description = "Texture"
      }, ParamRelevance.Binding),

      new ParamDefinition(new Param_String() {
        Name = "Name",
        NickName = "N",
        Description = "Name"
      }, ParamRelevance.Primary),

      new ParamDefinition(new Param_ModelTextureSlot() {
        Name = "Colour 1",
        NickName = "C1",
        Description = "The first colour of the granite texture"
      }, ParamRelevance.Primary),

      new ParamDefinition(new Param_ModelTextureSlot() {
        Name = "Colour 2",
        NickName = "C2",
        Description = "The second colour of the granite texture"
      }, ParamRelevance.Primary),

      new ParamDefinition(new Param_Boolean() {
        Name = "Swap Colours",
        NickName = "Sc",
        Description = "Swap colours"
      }, ParamRelevance.Primary),

      new ParamDefinition(new Param_Boolean() {
        Name = "Super Sample",
        NickName = "Ss",
        Description = "Super Sample"
      }, ParamRelevance.Primary),

      new ParamDefinition(new Param_Number() {
        Name = "Size",
        NickName = "S",
        Description = "Size [0.01..2.0]"
      }, ParamRelevance.Primary),

      new ParamDefinition(new Param_Number() {
        Name = "Spot Size",
        NickName = "Ss",
        Description = "Spot Size [0.0..1.0]"
      }, ParamRelevance.Primary),

      new ParamDefinition(new Param_Number() {
        Name = "Blending",
        NickName = "B",
        Description = "Blending [0.0..1.0]"
      }, ParamRelevance.Primary),
    };

    protected override ParamDefinition[] Inputs => inputs;
    protected override ParamDefinition[] Outputs => outputs;

    protected override void SolveInstance(IGH_DataAccess DA) {
      ModelRenderTexture texture;
      int i = 0;
      // When TryGetData reports failure for the Texture input, the component produces no outputs
      // for this iteration.
      if (!TryGetData(DA, inputs[i++].Param.Name, out texture)) { return; }
      string name;
      TryGetData(DA, inputs[i++].Param.Name, out name);
      ModelTextureSlot color1;
      TryGetData(DA, inputs[i++].Param.Name, out color1);
      ModelTextureSlot color2;
      TryGetData(DA, inputs[i++].Param.Name, out color2);
      bool? swapColors;
      TryGetData(DA, inputs[i++].Param.Name, out swapColors);
      bool? superSample;
      TryGetData(DA, inputs[i++].Param.Name, out superSample);
      double? size;
      TryGetData(DA, inputs[i++].Param.Name, out size);
      double? spotSize;
      TryGetData(DA, inputs[i++].Param.Name, out spotSize);
      double? blending;
      TryGetData(DA, inputs[i++].Param.Name, out blending);
      // A ModelRenderTexture and a string can only be the same reference when both are null, so
      // valid is false exactly when neither Texture nor Name was supplied.
      bool valid = !ReferenceEquals(texture, name);
      // These checks only run when more than the single Texture input is shown on the component.
      if (Params.Input.Count > 1) {
        if (!valid) {
          // Without a texture or a name, there is nothing to create or modify, so the component
          // warns and stops.
          if (string.IsNullOrEmpty(name) || Params.Input.Sum(x => x.VolatileDataCount) > 0) {
            AddRuntimeMessage(GH_RuntimeMessageLevel.Warning, "Assign a 'Name' to create a new texture, or use the 'Texture' input to modify an existing one.");
            return;
          }
        }

        // A name that Rhino rejects as a component name raises an error rather than producing a
        // texture.
        if (name != null && !ModelComponent.IsValidComponentName(name)) {
          AddRuntimeMessage(GH_RuntimeMessageLevel.Error, $"'{name}' is not a valid texture name.");
          return;
        }
      }

      // When none of the property inputs has a value, this block is skipped, and the incoming
      // texture passes through unchanged.
      if (AnyHasValue(name, color1, color2, superSample, swapColors, size, spotSize, blending)) {
        // Starts from the incoming texture's attributes, or from blank attributes when no texture
        // was given, so unset properties keep their current values.
        var attributes = texture?.ToAttributes() ?? new ModelRenderTexture.Attributes();
        if (name != null) { attributes.Name = name; }
        // With no render content, a fresh granite texture is created. Content of another type is
        // replaced by a granite one, and MatchData is called on it with the old content before the
        // swap.
        if (attributes.RenderTexture == null) {
          attributes.RenderTexture = RenderContentType.NewContentFromTypeId(ContentUuids.GraniteTextureType) as RenderTexture;
        } else if (attributes.RenderTexture.TypeId != ContentUuids.GraniteTextureType) {
          var newRenderTexture = RenderContentType.NewContentFromTypeId(ContentUuids.GraniteTextureType) as RenderTexture;
          newRenderTexture.MatchData(attributes.RenderTexture);
          attributes.RenderTexture = newRenderTexture;
        }
        // Colours are written into the named child slots. Those same keys are read back for
        // outputs C1 and C2.
        if (color1 != null) { color1.ApplyToChildSlot(attributes.RenderTexture, "color-one"); }
        if (color2 != null) { color2.ApplyToChildSlot(attributes.RenderTexture, "color-two"); }
        if (superSample != null) { attributes.RenderTexture.Fields?.Set("super-sample", superSample.Value); }
        if (swapColors != null) { attributes.RenderTexture.Fields?.Set("swap-colors", swapColors.Value); }
        // Numeric inputs are clamped to the ranges given in their descriptions: a Size of 5.0 is
        // stored as 2.0, 0.001 becomes 0.01, and a Spot Size of -0.3 becomes 0.0.
        if (size != null) { attributes.RenderTexture.Fields?.Set("size", RhinoMath.Clamp(size.Value, 0.01, 2.0)); }
        if (spotSize != null) { attributes.RenderTexture.Fields?.Set("spot-size", RhinoMath.Clamp(spotSize.Value, 0.0, 1.0)); }
        if (blending != null) { attributes.RenderTexture.Fields?.Set("blending", RhinoMath.Clamp(blending.Value, 0.0, 1.0)); }
        // If the result of ToModelData is not a ModelRenderTexture, the cast yields null and no
        // outputs are set.
        texture = attributes.ToModelData() as ModelRenderTexture;
      }

      if (texture != null) {
        int j = 0;

        // The values are passed as lambdas, so each one is only evaluated when TrySetData calls
        // it. The Texture output is null when neither a texture nor a name was supplied.
        TrySetData(DA, outputs[j++].Param.Name, () => valid ? texture : null);
        TrySetData(DA, outputs[j++].Param.Name, () => texture.Name);
        TrySetData(DA, outputs[j++].Param.Name, () => texture.GetTextureSlot("color-one"));
        TrySetData(DA, outputs[j++].Param.Name, () => texture.GetTextureSlot("color-two"));
        // Values are read back from the texture rather than echoed from the inputs, so the outputs
        // show what was actually stored: a Size input of 5.0 comes out as 2.0.
        TrySetData(DA, outputs[j++].Param.Name, () => texture.GetFieldValue<bool>("swap-colors"));
        TrySetData(DA, outputs[j++].Param.Name, () => texture.GetFieldValue<bool>("super-sample"));
        TrySetData(DA, outputs[j++].Param.Name, () => texture.GetFieldValue<double>("size"));
        TrySetData(DA, outputs[j++].Param.Name, () => texture.GetFieldValue<double>("spot-size"));
        TrySetData(DA, outputs[j++].Param.Name, () => texture.GetFieldValue<double>("blending"));
      }
    }
  }
}
