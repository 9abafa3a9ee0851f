/*
 * Builds or edits an fBm render texture from Grasshopper inputs. SolveInstance reads the inputs by
 * name in table order and requires either an existing texture or a new name. It starts from the
 * existing texture's attributes, or empty ones, and swaps in fBm content if the stored type
 * differs. It then applies the two colour slots, the two switches, and the clamped roughness,
 * octave and gain values. The texture, edited or not, is then split back into the outputs, so they
 * report what is stored rather than what was typed in.
 */
using Grasshopper;
using Grasshopper.Kernel;
using Grasshopper.Kernel.Parameters;
using Grasshopper.Kernel.Types;
using Grasshopper.Rhinoceros;
using Grasshopper.Rhinoceros.Render;
using Grasshopper.Rhinoceros.Render.Params;
using Rhino;
using Rhino.DocObjects;
using Rhino.Render;
using System;
using System.Linq;

namespace IOComponents.Rhinoceros.Render
{
  /// <summary>
  /// Represents a component used to modify an existing texture's attributes.
  /// </summary>
  public class Component_fBmTexture : ZuiComponent
  {
    #region Parameters

    /// <summary>
    /// Defines the inpur parameters used for this component.
    /// </summary>
    private static readonly ParamDefinition[] inputs =
    {
      new ParamDefinition(new Param_ModelRenderTexture
      {
        Name = "Texture",
        NickName = "T",
        Description = "Texture",
        Optional = true
      }, ParamRelevance.Binding),
      new ParamDefinition(new Param_String
      {
        Name = "Name",
        NickName = "N",
        Description = "Name",
        Optional = true
      }, ParamRelevance.Primary),
      new ParamDefinition(new Param_ModelTextureSlot
      {
        Name = "Colour 1",
        NickName = "C1",
        Description = "The first colour of the fBm texture",
        Optional = true
      }, ParamRelevance.Primary),
      new ParamDefinition(new Param_ModelTextureSlot
      {
        Name = "Colour 2",
        NickName = "C2",
        Description = "The second colour of the fBm texture",
        Optional = true
      }, ParamRelevance.Primary),
      new ParamDefinition(new Param_Boolean
      {
        Name = "Swap Colours",
        NickName = "Sc",
        Description = "Swap colours",
        Optional = true
      }, ParamRelevance.Primary),
      new ParamDefinition(new Param_Boolean
      {
        Name = "Super Sample",
        NickName = "Ss",
        Description = "Super Sample",
        Optional = true
      }, ParamRelevance.Primary),
      new ParamDefinition(new Param_Number
      {
        Name = "Roughness",
        NickName = "R",
        Description = "Roughness [0.0..2.0]",
        Optional = true
      }, ParamRelevance.Primary),
      new ParamDefinition(new Param_Integer
      {
        Name = "Max Octaves",
        NickName = "Mo",
        Description = "Max Octaves [0..20]",
        Optional = true
      }, ParamRelevance.Primary),
      new ParamDefinition(new Param_Number
      {
        Name = "Gain",
        NickName = "G",
        Description = "Gain [0.0..1000.0]",
        Optional = true
      }, ParamRelevance.Primary)
    };


    /// <summary>
    /// Defines the output parameters used for this component.
    /// </summary>
    private static readonly ParamDefinition[] outputs =
    {
      new ParamDefinition(new Param_ModelRenderTexture
      {
        Name = "Texture",
        NickName = "T",
        Description = "Texture"
      }, ParamRelevance.Binding),
      new ParamDefinition(new Param_String
      {
        Name = "Name",
        NickName = "N",
        Description = "Name"
      }, ParamRelevance.Primary),
      new ParamDefinition(new Param_ModelTextureSlot
      {
        Name = "Colour 1",
        NickName = "C1",
        Description = "The first colour of the fBm texture"
      }, ParamRelevance.Primary),
      new ParamDefinition(new Param_ModelTextureSlot
      {
        Name = "Colour 2",
        NickName = "C2",
        Description = "The second colour of the fBm texture"
      }, ParamRelevance.Primary),
      new ParamDefinition(new Param_Boolean
      {
        Name = "Swap Colours",
        NickName = "Sc",
        Description = "Swap colours"
      }, ParamRelevance.Primary),
      new ParamDefinition(new Param_Boolean
      {
        Name = "Super Sample",
        NickName = "Ss",
        Description = "Super Sample"
      }, ParamRelevance.Primary),
      new ParamDefinition(new Param_Number
      {
        Name = "Roughness",
        NickName = "R",
        Description = "Roughness [0.0..2.0]"
      }, ParamRelevance.Primary),
      new ParamDefinition(new Param_Integer
      {
        Name = "Max Octaves",
        NickName = "Mo",
        Description = "Max Octaves [0..20]"
      }, ParamRelevance.Primary),
      new ParamDefinition(new Param_Number
      {
        Name = "Gain",
        NickName = "G",
        Description = "Gain [0.0..1000.0]"
      }, ParamRelevance.Primary)
    };
    
    #endregion

    public override sealed GH_Exposure Exposure => GH_Exposure.septenary | GH_Exposure.obscure;

    /// <summary>
    /// Grasshopper matches saved instances of the component by this GUID, so it has to stay the
    /// same.
    /// </summary>
    public override Guid ComponentGuid => new Guid("{569CDF13-021F-449D-B975-3A51BD750212}");

    protected override System.Drawing.Bitmap Icon => Properties.Resources.RenderFBMTexture_24x24;

    public Component_fBmTexture()
      : base
      (
        "fBm Texture",
        "fBm Texture",
        "Create a fractal Brownian motion texture",
        ModuleOptions.ComponentsCategory, ModuleOptions.MaterialsSubcategory
      ) { }

    protected override ParamDefinition[] Inputs => inputs;

    protected override ParamDefinition[] Outputs => outputs;

    protected override void SolveInstance(IGH_DataAccess DA)
    {
      // Starting at -1 makes each ++index yield 0, 1, 2 and so on, so every read follows the
      // inputs table; reordering that table changes which variable each input fills.
      int index = -1;

      // The first input is the texture to edit. If no other input gives a change, it passes
      // through to the outputs unchanged; if this read fails, the solve ends with nothing set.
      if (!TryGetData(DA, inputs[++index].Param.Name, out ModelRenderTexture texture))
        return;

      TryGetData(DA, inputs[++index].Param.Name, out string name);
      // Colour inputs are slot values applied to the color-one and color-two child slots below,
      // not plain colours written to fields.
      TryGetData(DA, inputs[++index].Param.Name, out ModelTextureSlot colourOne);
      TryGetData(DA, inputs[++index].Param.Name, out ModelTextureSlot colourTwo);
      // Nullable values tell "not given" apart from false or zero, so an absent input leaves the
      // stored field as it was.
      TryGetData(DA, inputs[++index].Param.Name, out bool? swapColours);
      TryGetData(DA, inputs[++index].Param.Name, out bool? superSample);
      TryGetData(DA, inputs[++index].Param.Name, out double? roughness);
      TryGetData(DA, inputs[++index].Param.Name, out int? maxOctaves);
      TryGetData(DA, inputs[++index].Param.Name, out double? gain);

      // Comparing an object with a string is by reference, and a texture and a string are never
      // the same reference, so valid is false only when both the first input and the name are
      // null.
      bool valid = (object) texture != name;

      // These checks run only when inputs beyond the binding one are shown on the component.
      if (Params.Input.Count > 1)
      {
        if (!valid)
        {
          // On this path name is null, so the first test holds and the warning is always raised.
          if
          (
            (string.IsNullOrEmpty(name))
            ||
            (Params.Input.Sum(x => x.VolatileDataCount) > 0)
          )
          {
            AddRuntimeMessage(GH_RuntimeMessageLevel.Warning, $"Assign a '{inputs[1].Param.Name}' to create a new texture, or use the '{inputs[0].Param.Name}' input to modify an existing one.");
            return;
          }
        }

        // A given name must pass the model's component-name rule; otherwise the solve stops with
        // an error.
        if (name is object && !ModelComponent.IsValidComponentName(name))
        {
          AddRuntimeMessage(GH_RuntimeMessageLevel.Error, $"'{name}' is not a valid texture name.");
          return;
        }
      }

      // Only these inputs count as changes; with none of them given, texture keeps the first
      // input's value and no new content is made.
      if
      (
        AnyHasValue
        (
          name,
          colourOne,
          colourTwo,
          superSample,
          swapColours,
          roughness,
          maxOctaves,
          gain
        )
      )
      {
        // Without a first input, editing starts from empty attributes, which yields a new texture
        // named by the name input.
        var attributes = texture?.ToAttributes() ?? new ModelRenderTexture.Attributes();

        if (name is object)
          attributes.Name = (ModelContentName)name;

        // Content of another type is replaced by a fresh fBm texture, and MatchData is called with
        // the old content before the swap.
        if (attributes.RenderTexture is null)
          attributes.RenderTexture = RenderContentType.NewContentFromTypeId(ContentUuids.FBmTextureType) as RenderTexture;
        else if(attributes.RenderTexture.TypeId != ContentUuids.FBmTextureType)
        {
          var replacement = RenderContentType.NewContentFromTypeId(ContentUuids.FBmTextureType) as RenderTexture;
          replacement.MatchData(attributes.RenderTexture);
          attributes.RenderTexture = replacement;
        }

        // The null-conditional calls leave a slot untouched when its colour input is absent.
        colourOne?.ApplyToChildSlot(attributes.RenderTexture, "color-one", SlotType.Color);
        colourTwo?.ApplyToChildSlot(attributes.RenderTexture, "color-two", SlotType.Color);

        // These field keys are read back below with the same strings, so a key changed in one
        // place must change in the other.
        if (superSample.HasValue)
          attributes.RenderTexture.Fields.Set("super-sample", superSample.Value);

        if (swapColours.HasValue)
          attributes.RenderTexture.Fields.Set("swap-colors", swapColours.Value);

        // Roughness is clamped to 0 to 2, so 3.5 is stored as 2.
        if (roughness.HasValue)
          attributes.RenderTexture.Fields.Set("roughness", RhinoMath.Clamp(roughness.Value, 0.0, 2.0));

        // Octaves are clamped as integers: 25 becomes 20, and -3 becomes 0.
        if (maxOctaves.HasValue)
          attributes.RenderTexture.Fields.Set("max-octaves", RhinoMath.Clamp(maxOctaves.Value, 0, 20));

        // Gain is clamped to 0 to 1000, so 1500 is stored as 1000.
        if(gain.HasValue)
          attributes.RenderTexture.Fields.Set("gain", RhinoMath.Clamp(gain.Value, 0.0, 1000.0));

        // If the conversion does not give a ModelRenderTexture, the as cast makes texture null and
        // the outputs stay unset.
        texture = attributes.ToModelData() as ModelRenderTexture;
      }

      if(texture is object)
      {
        index = -1;

        // The texture output is null when valid is false. The other outputs read back what the
        // texture stores, so clamped values appear, such as 20 octaves for an input of 25.
        TrySetData(DA, outputs[++index].Param.Name, () => !valid ? default : texture);
        TrySetData(DA, outputs[++index].Param.Name, () => texture.Name);
        TrySetData(DA, outputs[++index].Param.Name, () => texture.GetTextureSlot("color-one"));
        TrySetData(DA, outputs[++index].Param.Name, () => texture.GetTextureSlot("color-two"));
        // Swap and super-sample are set in the order of the outputs table, which differs from the
        // order they were written above.
        TrySetData(DA, outputs[++index].Param.Name, () => texture.GetFieldValue<bool>("swap-colors"));
        TrySetData(DA, outputs[++index].Param.Name, () => texture.GetFieldValue<bool>("super-sample"));
        TrySetData(DA, outputs[++index].Param.Name, () => texture.GetFieldValue<double>("roughness"));
        // Max octaves is read back as an int to match the integer output parameter.
        TrySetData(DA, outputs[++index].Param.Name, () => texture.GetFieldValue<int>("max-octaves"));
        TrySetData(DA, outputs[++index].Param.Name, () => texture.GetFieldValue<double>("gain"));
      }
    }
  }
}
