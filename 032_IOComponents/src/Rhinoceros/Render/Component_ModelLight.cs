/*
 * Takes a light, applies any supplied overrides for enabled state, diffuse colour, intensity,
 * shadow intensity and falloff to a copy, and reports the resulting values. The static constructor
 * builds the shared input and output parameter definitions once. SolveInstance reads inputs and
 * writes outputs with a running index, so the order of the reads and writes must match the order
 * of those arrays. Intensity is multiplied by 1000 for falloff above Constant when written and
 * divided by 1000 when reported, so a supplied value reads back unchanged.
 */
using System;
using System.Drawing;

using Grasshopper.Kernel;
using Grasshopper.Kernel.Parameters;
using Grasshopper.Kernel.Types;

using static Rhino.Geometry.Light;

namespace IOComponents.Rhinoceros.Render;

public class Component_ModelLight : ZuiComponent
{
  /// <summary>
  /// Shared by every instance of the component and filled in the static constructor; SolveInstance
  /// looks up parameter names by position in these arrays.
  /// </summary>
  private static readonly ParamDefinition[] inputs;
  private static readonly ParamDefinition[] outputs;

  public override GH_Exposure Exposure => GH_Exposure.quarternary;
  public override Guid ComponentGuid => new("{A9DF4095-08A3-401F-8670-5CBCBE05206F}");
  protected override Bitmap Icon => IOComponents.Properties.Resources.ModelLight_24x24;

  /// <summary>
  /// Initializes a new instance of the Component_ModelLight class.
  /// </summary>
  public Component_ModelLight()
    : base
    (
      "Light Attributes", "Light",
      "Modify or inspect the attributes of a light.",
      ModuleOptions.ComponentsCategory, ModuleOptions.SceneSubcategory
    )
  { }

  protected override ParamDefinition[] Inputs => inputs;
  protected override ParamDefinition[] Outputs => outputs;
  protected override void SolveInstance(IGH_DataAccess DA)
  {
    // Declarations
    int inIndex = 0, outIndex = 0;

    // Inputs
    GH_Light light;
    // When TryGetData returns false, the solve ends before any output is set.
    if (!TryGetData(DA, inputs[inIndex++].Param.Name, out light))
      return;

    // Nullable so that a null value leaves the matching light property untouched.
    bool? enabled;
    Color? diffuse;
    double? intensity;
    double? shadowIntensity;
    Attenuation? type;

    if (!TryGetData(DA, inputs[inIndex++].Param.Name, out enabled))
      return;

    if (!TryGetData(DA, inputs[inIndex++].Param.Name, out diffuse))
      return;

    if (!TryGetData(DA, inputs[inIndex++].Param.Name, out intensity))
      return;

    if (!TryGetData(DA, inputs[inIndex++].Param.Name, out shadowIntensity))
      return;

    if (!TryGetData(DA, inputs[inIndex++].Param.Name, out type))
      return;

    // Without any override, the incoming light is passed through as is and is not copied.
    if (enabled != null || diffuse != null || intensity != null || shadowIntensity != null || type != null)
    {
      // Edits go to a duplicate so the light received from upstream is not changed.
      light = light.Duplicate() as GH_Light;
      if (enabled != null)
        light.Value.IsEnabled = (bool)enabled;

      if (diffuse != null)
        light.Value.Diffuse = (Color)diffuse;

      // Falloff is applied before intensity because the intensity scaling reads the new
      // attenuation type. For example, Falloff set to Linear with Intensity 0.5 stores 500.
      if (type != null)
        light.Value.AttenuationType = (Attenuation)type;

      // The lower bound is zero, so an input of -2 is stored as 0.
      if (intensity != null)
        light.Value.Intensity =
          Rhino.RhinoMath.Clamp(
            (double)intensity * (light.Value.AttenuationType > Attenuation.Constant ? 1000 : 1),
            0, double.MaxValue
          );

      // Values are kept in [0, 1], so 1.5 is stored as 1.
      if (shadowIntensity != null)
        light.Value.ShadowIntensity =
          Rhino.RhinoMath.Clamp((double)shadowIntensity, 0, 1);

    }

    // Outputs
    outIndex = 0;
    // Output order mirrors the outputs array.
    TrySetData(DA, outputs[outIndex++].Param.Name, () => light);
    TrySetData(DA, outputs[outIndex++].Param.Name, () => light.Value.IsEnabled);
    TrySetData(DA, outputs[outIndex++].Param.Name, () => light.Value.Diffuse);
    // This reverses the input scaling. A stored 500 under Linear falloff is reported as 0.5, and a
    // Constant light is reported unscaled.
    TrySetData(DA, outputs[outIndex++].Param.Name, () => light.Value.Intensity / (light.Value.AttenuationType > Attenuation.Constant ? 1000 : 1));
    TrySetData(DA, outputs[outIndex++].Param.Name, () => light.Value.ShadowIntensity);
    TrySetData(DA, outputs[outIndex++].Param.Name, () => light.Value.AttenuationType);
  }

  /// <summary>
  /// Runs once, before the inputs and outputs arrays are first used.
  /// </summary>
  static Component_ModelLight()
  {
    // Lists the integer value of each Attenuation member next to its name, because the Falloff
    // input takes a plain integer that SolveInstance treats as an Attenuation.
    var falloffDescription = "Falloff: " + "\r\n" +
      $"{(int)Attenuation.Constant:D}) Constant"   + "\r\n" +
      $"{(int)Attenuation.Linear:D}) Linear"       + "\r\n" +
      $"{(int)Attenuation.InverseSquared:D}) Inverse Squared" + "\r\n";

    var p_Light = new Param_Light()
    {
      Name = "Light",
      NickName = "L",
      Description = "The light"
    };

    var p_Bool_Enabled = new Param_Boolean()
    {
      Name = "Enabled",
      NickName = "E",
      Description = "Defines if the light is turned on (True) or off (False)",
      Optional = true,
    };

    var p_Colour = new Param_Colour()
    {
      Name = "Colour",
      NickName = "C",
      Description = "Diffuse color",
      Optional = true,
    };

    var p_Number_Intensity = new Param_Number()
    {
      Name = "Intensity",
      NickName = "I",
      Description = "Light intensity" + "\r\n" +
      "[0.0..∞)",
      Optional = true,
    };

    var p_Number_ShadowIntensity = new Param_Number()
    {
      Name = "Shadow Intensity",
      NickName = "Si",
      Description = "Shadow intensity" + "\r\n" +
      "[0.0..1.0]",
      Optional = true,
    };

    var p_Integer_Falloff = new Param_Integer()
    {
      Name = "Falloff",
      NickName = "F",
      Description = falloffDescription,
      Optional = true,
    };

    // Only the Light input is required. Its position and the order of the entries after it must
    // match the sequence of TryGetData calls in SolveInstance.
    inputs = new ParamDefinition[]
    {
      new ParamDefinition(p_Light),
      new ParamDefinition(p_Bool_Enabled, ParamRelevance.Primary),
      new ParamDefinition(p_Colour, ParamRelevance.Primary),
      new ParamDefinition(p_Number_Intensity, ParamRelevance.Primary),
      new ParamDefinition(p_Number_ShadowIntensity, ParamRelevance.Primary),
      new ParamDefinition(p_Integer_Falloff, ParamRelevance.Primary),
    };

    // The entries must stay in the order used by the TrySetData calls.
    outputs = new ParamDefinition[]
    {
      new ParamDefinition(new Param_Light()
      {
        Name = "Light",
        NickName = "L",
        Description = "The light"
      }),
      new ParamDefinition(new Param_Boolean()
      {
        Name = "Enabled",
        NickName = "E",
        Description = "Defines if the light is turned on (True) or off (False)",
      }, ParamRelevance.Primary),
      new ParamDefinition(new Param_Colour()
      {
        Name = "Colour",
        NickName = "C",
        Description = "Diffuse color",
      }, ParamRelevance.Primary),
      new ParamDefinition(new Param_Number()
      {
        Name = "Intensity",
        NickName = "I",
        Description = "Light intensity" + "\r\n" +
        "[0.0..∞)",
      }, ParamRelevance.Primary),
      new ParamDefinition(new Param_Number()
      {
        Name = "Shadow Intensity",
        NickName = "Si",
        Description = "Shadow intensity" + "\r\n" +
        "[0.0..1.0]",
      }, ParamRelevance.Primary),
      new ParamDefinition(new Param_Integer()
      {
        Name = "Falloff",
        NickName = "F",
        Description = falloffDescription,
        Optional = true,
      }, ParamRelevance.Primary),
    };
  }
}
