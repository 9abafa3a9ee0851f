/*
 * Creates or edits a Rhino noise render texture from Grasshopper inputs, then reports every
 * property of the resulting texture on matching outputs. SolveInstance reads the inputs in the
 * order of the static inputs array. It then builds a new texture from the incoming one or from
 * scratch only when some property input has data, and writes the values into named render-content
 * fields and child slots. The two enums give the integers a user types for noise and synthesis
 * types. The four helper methods convert those enums to and from the strings stored in the fields.
 * VariableParameterMaintenance puts the same enum values on the integer inputs as named values.
 */
using Grasshopper;
using Grasshopper.Kernel;
using Grasshopper.Kernel.Parameters;
using Grasshopper.Rhinoceros;
using Grasshopper.Rhinoceros.Render;
using Grasshopper.Rhinoceros.Render.Params;
using Rhino.DocObjects;
using Rhino.Render;
using System;
using System.Drawing;
using System.Linq;

namespace IOComponents.Rhinoceros.Render
{
  public class Component_NoiseTexture : ZuiComponent
  {
    #region enums
    /// <summary>
    /// Member values run 0 to 7 in declaration order; the input descriptions print these integers
    /// through {n:D}. Reordering members changes which noise an already entered integer selects.
    /// </summary>
    private enum NoiseType
    {
      Perlin,
      Value,
      PerlinValue,
      Simplex,
      SparseConvolution,
      LatticeConvolution,
      WardsHermite,
      Aaltonen
    }

    /// <summary>
    /// FractalSum is 0 and Turbulence is 1, by declaration order.
    /// </summary>
    private enum SynthType
    {
      FractalSum,
      Turbulence
    }
    #endregion

    #region inputs and outputs
    /// <summary>
    /// SolveInstance reads these by position with an incrementing index, so the array order must
    /// match the sequence of TryGetData calls there. VariableParameterMaintenance also looks up
    /// "Noise Type" and "Spectral Synthesis" by Name, so renaming those entries stops their named
    /// values from being attached.
    /// </summary>
    private static readonly ParamDefinition[] inputs = {
      new ParamDefinition(new Param_ModelRenderTexture
      {
        Name = "Texture",
        NickName = "T",
        Description = "Texture",
        Optional = true
      },ParamRelevance.Binding),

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
        Description = "The first colour of the noise texture",
        Optional = true
      }, ParamRelevance.Primary),

      new ParamDefinition(new Param_ModelTextureSlot
      {
        Name = "Colour 2",
        NickName = "C2",
        Description = "The second colour of the noise texture",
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

      new ParamDefinition(new Param_Integer
      {
        Name = "Noise Type",
        NickName = "Nt",
        Description = string.Format(
          "Noise Type: \r\n" +
          "{0:D}) Perlin\r\n" +
          "{1:D}) Value\r\n" +
          "{2:D}) Perlin + Value\r\n" +
          "{3:D}) Simplex\r\n" +
          "{4:D}) Sparse Convolution\r\n" +
          "{5:D}) Lattice Convolution\r\n" +
          "{6:D}) Ward's Hermite\r\n" +
          "{7:D}) Aaltonen",
        (int)NoiseType.Perlin,
        (int)NoiseType.Value,
        (int)NoiseType.PerlinValue,
        (int)NoiseType.Simplex,
        (int)NoiseType.SparseConvolution,
        (int)NoiseType.LatticeConvolution,
        (int)NoiseType.WardsHermite,
        (int)NoiseType.Aaltonen),
        Optional = true
      }, ParamRelevance.Primary),

      new ParamDefinition(new Param_Integer
      {
        Name = "Spectral Synthesis",
        NickName = "Ss",
        Description = string.Format(
          "Spectral Synthesis Type: \r\n" +
          "{0:D}) Fractal Sum\r\n" +
          "{1:D}) Turbulence",
        (int)SynthType.FractalSum,
        (int)SynthType.Turbulence),
        Optional = true
      }, ParamRelevance.Primary),

      new ParamDefinition(new Param_Integer
      {
        Name = "Octaves",
        NickName = "O",
        Description = "Octaves [1..10]",
        Optional = true
      }, ParamRelevance.Primary),

      new ParamDefinition(new Param_Number
      {
        Name = "Frequency Multiplier",
        NickName = "Fm",
        Description = "Frequency Multiplier [0.0..100.0]",
        Optional = true
      }, ParamRelevance.Primary),

      new ParamDefinition(new Param_Number
      {
        Name = "Amplitude Multiplier",
        NickName = "Am",
        Description = "Amplitude Multiplier [0.0..100.0]",
        Optional = true
      }, ParamRelevance.Primary),

      new ParamDefinition(new Param_Boolean
      {
        Name = "Scale to Clamp",
        NickName = "Sc",
        Description = "Scale the noise texture to the minimum and maximum clamping values",
        Optional = true
      }, ParamRelevance.Primary),

      new ParamDefinition(new Param_Number
      {
        Name = "Min",
        NickName = "Mn",
        Description = "The minimum clamping value [-1.0..1.0]",
        Optional = true
      }, ParamRelevance.Primary),

      new ParamDefinition(new Param_Number
      {
        Name = "Max",
        NickName = "Mx",
        Description = "The maximum clamping value [-1.0..1.0]",
        Optional = true
      }, ParamRelevance.Primary),

      new ParamDefinition(new Param_Number
      {
        Name = "Gain",
        NickName = "G",
        Description = "The gain clamping value [0.0..1.0]",
        Optional = true
      }, ParamRelevance.Primary)
    };

    /// <summary>
    /// Mirrors the inputs one for one, and SolveInstance writes them by position in the same order.
    /// Adding or moving an entry here must be matched in the TrySetData sequence.
    /// </summary>
    private static readonly ParamDefinition[] outputs = {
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
        Description = "The first colour of the noise texture"
      }, ParamRelevance.Primary),

      new ParamDefinition(new Param_ModelTextureSlot
      {
        Name = "Colour 2",
        NickName = "C2",
        Description = "The second colour of the noise texture"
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

      new ParamDefinition(new Param_Integer
      {
        Name = "Noise Type",
        NickName = "Nt",
        Description = string.Format(
          "Noise Type: \r\n" +
          "{0:D}) Perlin\r\n" +
          "{1:D}) Value\r\n" +
          "{2:D}) Perlin + Value\r\n" +
          "{3:D}) Simplex\r\n" +
          "{4:D}) Sparse Convolution\r\n" +
          "{5:D}) Lattice Convolution\r\n" +
          "{6:D}) Ward's Hermite\r\n" +
          "{7:D}) Aaltonen",
        (int)NoiseType.Perlin,
        (int)NoiseType.Value,
        (int)NoiseType.PerlinValue,
        (int)NoiseType.Simplex,
        (int)NoiseType.SparseConvolution,
        (int)NoiseType.LatticeConvolution,
        (int)NoiseType.WardsHermite,
        (int)NoiseType.Aaltonen)
      }, ParamRelevance.Primary),

      new ParamDefinition(new Param_Integer
      {
        Name = "Spectral Synthesis",
        NickName = "Ss",
        Description = string.Format(
          "Spectral Synthesis Type: \r\n" +
          "{0:D}) Fractal Sum\r\n" +
          "{1:D}) Turbulence",
        (int)SynthType.FractalSum,
        (int)SynthType.Turbulence)
      }, ParamRelevance.Primary),

      new ParamDefinition(new Param_Integer
      {
        Name = "Octaves",
        NickName = "O",
        Description = "Octaves [1..10]"
      }, ParamRelevance.Primary),

      new ParamDefinition(new Param_Number
      {
        Name = "Frequency Multiplier",
        NickName = "Fm",
        Description = "Frequency Multiplier [0.0..100.0]"
      }, ParamRelevance.Primary),

      new ParamDefinition(new Param_Number
      {
        Name = "Amplitude Multiplier",
        NickName = "Am",
        Description = "Amplitude Multiplier [0.0..100.0]"
      }, ParamRelevance.Primary),

      new ParamDefinition(new Param_Boolean
      {
        Name = "Scale to Clamp",
        NickName = "Sc",
        Description = "Scale the noise texture to the minimum and maximum clamping values"
      }, ParamRelevance.Primary),

      new ParamDefinition(new Param_Number
      {
        Name = "Min",
        NickName = "Mn",
        Description = "The minimum clamping value [-1.0..1.0]"
      }, ParamRelevance.Primary),

      new ParamDefinition(new Param_Number
      {
        Name = "Max",
        NickName = "Mx",
        Description = "The maximum clamping value [-1.0..1.0]"
      }, ParamRelevance.Primary),

      new ParamDefinition(new Param_Number
      {
        Name = "Gain",
        NickName = "G",
        Description = "The gain clamping value [0.0..1.0]"
      }, ParamRelevance.Primary)
    };
    #endregion

    public override GH_Exposure Exposure =>
          GH_Exposure.septenary | GH_Exposure.obscure;

    /// <summary>
    /// Grasshopper identifies the component by this GUID in saved definitions, so it must stay
    /// fixed.
    /// </summary>
    public override Guid ComponentGuid => new Guid("{7b783bf4-a4eb-4a42-b2fc-d35ea15036e0}");

    protected override Bitmap Icon => Properties.Resources.RenderNoiseTexture_24x24;

    public Component_NoiseTexture()
      : base("Noise Texture", "Noise Texture", "Create a procedural noise texture", ModuleOptions.ComponentsCategory, ModuleOptions.MaterialsSubcategory)
    { }

    protected override ParamDefinition[] Inputs => inputs;
    protected override ParamDefinition[] Outputs => outputs;

    /// <summary>
    /// Runs after the base maintenance so the input list is already settled before it is searched
    /// by name.
    /// </summary>
    public override void VariableParameterMaintenance()
    {
      base.VariableParameterMaintenance();

      // IndexOfInputParam returns a negative index when no input has that name; the check then
      // skips the block instead of indexing out of range.
      var noiseParamIndex = this.Params.IndexOfInputParam("Noise Type");
      if (noiseParamIndex >= 0 && this.Params.Input[noiseParamIndex] is Param_Integer noiseParam)
      {
        // Clearing first keeps repeated maintenance calls from adding each named value again.
        noiseParam.ClearNamedValues();
        noiseParam.AddNamedValue("Perlin", (int)NoiseType.Perlin);
        noiseParam.AddNamedValue("Value", (int)NoiseType.Value);
        noiseParam.AddNamedValue("Perlin + Value", (int)NoiseType.PerlinValue);
        noiseParam.AddNamedValue("Simplex", (int)NoiseType.Simplex);
        noiseParam.AddNamedValue("Sparse Convolution", (int)NoiseType.SparseConvolution);
        noiseParam.AddNamedValue("Lattice Convolution", (int)NoiseType.LatticeConvolution);
        noiseParam.AddNamedValue("Ward's Hermite", (int)NoiseType.WardsHermite);
        noiseParam.AddNamedValue("Aaltonen", (int)NoiseType.Aaltonen);
      }

      var spectralParamIndex = this.Params.IndexOfInputParam("Spectral Synthesis");
      if (spectralParamIndex >= 0 && this.Params.Input[spectralParamIndex] is Param_Integer spectralParam)
      {
        spectralParam.ClearNamedValues();
        spectralParam.AddNamedValue("Fractal Sum", (int)SynthType.FractalSum);
        spectralParam.AddNamedValue("Turbulence", (int)SynthType.Turbulence);
      }
    }

    /// <summary>
    /// Reads every input, and checks that a new texture can be named or an existing one given. It
    /// builds a modified texture only when some property input carries data, then fills all outputs
    /// from whichever texture results.
    /// </summary>
    protected override void SolveInstance(IGH_DataAccess DA)
    {
      var nextIn = 0;
      // The Texture input is read first, and a false result ends the solve with no outputs set;
      // all later reads ignore their result and leave null when empty.
      if (!TryGetData(DA, inputs[nextIn++].Param.Name, out ModelRenderTexture texture)) return;
      TryGetData(DA, inputs[nextIn++].Param.Name, out string name);
      TryGetData(DA, inputs[nextIn++].Param.Name, out ModelTextureSlot colorOne);
      TryGetData(DA, inputs[nextIn++].Param.Name, out ModelTextureSlot colorTwo);
      TryGetData(DA, inputs[nextIn++].Param.Name, out bool? swapColors);
      TryGetData(DA, inputs[nextIn++].Param.Name, out bool? superSample);
      // The integer input is read straight into the enum type; any value outside the declared
      // members later reaches NoiseTypeToString's fallback.
      TryGetData(DA, inputs[nextIn++].Param.Name, out NoiseType? noiseType);
      TryGetData(DA, inputs[nextIn++].Param.Name, out SynthType? synthType);
      TryGetData(DA, inputs[nextIn++].Param.Name, out int? octaves);
      TryGetData(DA, inputs[nextIn++].Param.Name, out double? frequency);
      TryGetData(DA, inputs[nextIn++].Param.Name, out double? amplitude);
      TryGetData(DA, inputs[nextIn++].Param.Name, out bool? scale2Clamp);
      TryGetData(DA, inputs[nextIn++].Param.Name, out double? min);
      TryGetData(DA, inputs[nextIn++].Param.Name, out double? max);
      TryGetData(DA, inputs[nextIn++].Param.Name, out double? gain);

      // texture and name have different types, so they can be the same reference only when both
      // are null. valid is therefore false only when neither an existing texture nor a new name
      // was given.
      var valid = !ReferenceEquals(texture, name);
      // The name checks apply only when the component shows more than the single Texture input.
      if (Params.Input.Count > 1)
      {
        // With no texture and no name, warn only if some input carries data; if every input is
        // empty the component stays silent instead of flagging an unwired node.
        if (!valid && Params.Input.Sum(x => x.VolatileDataCount) > 0)
        {
          // Returning here leaves every output unset.
          AddRuntimeMessage(GH_RuntimeMessageLevel.Warning, "Assign a 'Name' to create a new texture, or use the 'Texture' input to modify an existing one.");
          return;
        }
        else if (name != null && !ModelComponent.IsValidComponentName(name))
        {
          // A name that fails IsValidComponentName is reported as an error and nothing is output;
          // a null name skips this check.
          AddRuntimeMessage(GH_RuntimeMessageLevel.Error, $"'{name}' is not a valid texture name.");
          return;
        }
      }

      // Texture is not part of this test. With only a texture wired, it passes through unchanged
      // and its properties are still reported below.
      if (
        AnyHasValue(name, colorOne, colorTwo, superSample, swapColors, noiseType, synthType, octaves, frequency, amplitude, scale2Clamp, min, max, gain)
      )
      {
        // make a new texture only if there's a good reason to
        {
          // Starts from the incoming texture's attributes when one exists, so properties not
          // supplied as inputs keep their existing values.
          var attrs = texture?.ToAttributes() ?? new ModelRenderTexture.Attributes();

          // A null name keeps the incoming texture's name; on a fresh Attributes object the name
          // stays whatever the default is.
          if (name != null) attrs.Name = name;

          // Three cases: no content gets a fresh noise texture, content of another type is
          // replaced, and existing noise content is edited in place on these attributes.
          if (attrs.RenderTexture == null)
            attrs.RenderTexture = RenderContentType.NewContentFromTypeId(ContentUuids.NoiseTextureType) as RenderTexture;
          else if (attrs.RenderTexture.TypeId != ContentUuids.NoiseTextureType)
          {
            // A render content's type cannot be switched in place, so a new noise texture is
            // created and MatchData is given the old content before the swap.
            var renTex = RenderContentType.NewContentFromTypeId(ContentUuids.NoiseTextureType) as RenderTexture;

            renTex.MatchData(attrs.RenderTexture);
            
            attrs.RenderTexture = renTex;
          }

          // Colour inputs go to the "color-one" and "color-two" child slots as colour slots; the
          // outputs later read the same slot names back.
          if (colorOne != null) colorOne.ApplyToChildSlot(attrs.RenderTexture, "color-one", SlotType.Color);
          if (colorTwo != null) colorTwo.ApplyToChildSlot(attrs.RenderTexture, "color-two", SlotType.Color);
          if (superSample != null) attrs.RenderTexture.Fields.Set("super-sample", superSample.Value);
          if (swapColors != null) attrs.RenderTexture.Fields.Set("swap-colors", swapColors.Value);
          // The field stores a string, so the enum is converted with NoiseTypeToString;
          // ParseNoiseType must accept every string written here.
          if (noiseType != null) attrs.RenderTexture.Fields.Set("noise-type", NoiseTypeToString(noiseType.Value));
          if (synthType != null) attrs.RenderTexture.Fields.Set("spectral-synthesis-type", SynthTypeToString(synthType.Value));
          // Numeric inputs are clamped to the ranges in their descriptions before storing. For
          // example, 0 octaves becomes 1, 15 becomes 10, and a frequency of -2.5 becomes 0.
          if (octaves != null) attrs.RenderTexture.Fields.Set("octave-count", Rhino.RhinoMath.Clamp(octaves.Value, 1, 10));
          if (frequency != null) attrs.RenderTexture.Fields.Set("frequency-multiplier", Rhino.RhinoMath.Clamp(frequency.Value, 0, 100.0));
          if (amplitude != null) attrs.RenderTexture.Fields.Set("amplitude-multiplier", Rhino.RhinoMath.Clamp(amplitude.Value, 0, 100.0));
          if (scale2Clamp != null) attrs.RenderTexture.Fields.Set("scale-to-clamp", scale2Clamp.Value);
          // Min and max are each clamped to [-1, 1] on their own; for example, 1.8 stores as 1.0.
          if (min != null) attrs.RenderTexture.Fields.Set("clamp-min", Rhino.RhinoMath.Clamp(min.Value, -1.0, 1.0));
          if (max != null) attrs.RenderTexture.Fields.Set("clamp-max", Rhino.RhinoMath.Clamp(max.Value, -1.0, 1.0));
          if (gain != null) attrs.RenderTexture.Fields.Set("gain", Rhino.RhinoMath.Clamp(gain.Value, 0, 1.0));

          // The rebuilt attributes become the texture reported below. If the conversion is not a
          // ModelRenderTexture, the cast gives null and no outputs are set.
          texture = attrs.ToModelData() as ModelRenderTexture;
        }
      }

      // Reached with null only when no texture came in and none was built, for example when every
      // input is empty.
      if (texture != null)
      {
        var nextOut = 0;

        // The Texture output is suppressed with default when neither a texture nor a name was
        // supplied. The other outputs still read from texture.
        TrySetData(DA, outputs[nextOut++].Param.Name, () => valid ? texture : default);
        TrySetData(DA, outputs[nextOut++].Param.Name, () => texture.Name);
        TrySetData(DA, outputs[nextOut++].Param.Name, () => texture.GetTextureSlot("color-one"));
        TrySetData(DA, outputs[nextOut++].Param.Name, () => texture.GetTextureSlot("color-two"));
        TrySetData(DA, outputs[nextOut++].Param.Name, () => texture.GetFieldValue<bool>("swap-colors"));
        TrySetData(DA, outputs[nextOut++].Param.Name, () => texture.GetFieldValue<bool>("super-sample"));
        // The stored strings are mapped back to enums so the output gives the same integers the
        // Noise Type and Spectral Synthesis inputs accept.
        TrySetData(DA, outputs[nextOut++].Param.Name, () => ParseNoiseType(texture.GetFieldValue<string>("noise-type")));
        TrySetData(DA, outputs[nextOut++].Param.Name, () => ParseSynthType(texture.GetFieldValue<string>("spectral-synthesis-type")));
        // Values are read back from the texture fields instead of echoing the inputs, so the
        // outputs show the clamped values and any properties carried over from the incoming
        // texture.
        TrySetData(DA, outputs[nextOut++].Param.Name, () => texture.GetFieldValue<int>("octave-count"));
        TrySetData(DA, outputs[nextOut++].Param.Name, () => texture.GetFieldValue<double>("frequency-multiplier"));
        TrySetData(DA, outputs[nextOut++].Param.Name, () => texture.GetFieldValue<double>("amplitude-multiplier"));
        TrySetData(DA, outputs[nextOut++].Param.Name, () => texture.GetFieldValue<bool>("scale-to-clamp"));
        TrySetData(DA, outputs[nextOut++].Param.Name, () => texture.GetFieldValue<double>("clamp-min"));
        TrySetData(DA, outputs[nextOut++].Param.Name, () => texture.GetFieldValue<double>("clamp-max"));
        TrySetData(DA, outputs[nextOut++].Param.Name, () => texture.GetFieldValue<double>("gain"));
      }
    }

    /// <summary>
    /// Gives the string written to the "noise-type" field. A value outside the declared members,
    /// such as (NoiseType)9, falls to the discard and is stored as "perlin".
    /// </summary>
    private static string NoiseTypeToString(NoiseType noiseType) => noiseType switch
    {
      NoiseType.Perlin => "perlin",
      NoiseType.Value => "valuenoise",
      NoiseType.PerlinValue => "perlin_plus_value",
      NoiseType.Simplex => "simplex",
      NoiseType.SparseConvolution => "sparseconvolution",
      NoiseType.LatticeConvolution => "latticeconvolution",
      NoiseType.WardsHermite => "wardshermite",
      NoiseType.Aaltonen => "aaltonen",
      _ => "perlin"
    };

    /// <summary>
    /// Inverse of NoiseTypeToString. An unknown string, or null, matches the discard, which
    /// recurses once on "perlin" and so yields Perlin.
    /// </summary>
    private static NoiseType ParseNoiseType(string noiseType) => noiseType switch
    {
      "perlin" => NoiseType.Perlin,
      "valuenoise" => NoiseType.Value,
      "perlin_plus_value" => NoiseType.PerlinValue,
      "simplex" => NoiseType.Simplex,
      "sparseconvolution" => NoiseType.SparseConvolution,
      "latticeconvolution" => NoiseType.LatticeConvolution,
      "wardshermite" => NoiseType.WardsHermite,
      "aaltonen" => NoiseType.Aaltonen,
      _ => ParseNoiseType("perlin"),
    };

    /// <summary>
    /// Gives the string written to "spectral-synthesis-type"; undefined enum values are stored as
    /// "fractalsum".
    /// </summary>
    private static string SynthTypeToString(SynthType spectral_synthesis_type) => spectral_synthesis_type switch
    {
      SynthType.FractalSum => "fractalsum",
      SynthType.Turbulence => "turbulence",
      _ => "fractalsum"
    };

    /// <summary>
    /// Inverse of SynthTypeToString. Any other string, including null, recurses once on
    /// "fractalsum" and yields FractalSum.
    /// </summary>
    private static SynthType ParseSynthType(string spectral_synthesis_type) => spectral_synthesis_type switch
    {
      "fractalsum" => SynthType.FractalSum,
      "turbulence" => SynthType.Turbulence,
      _ => ParseSynthType("fractalsum"),
    };
  }
}
