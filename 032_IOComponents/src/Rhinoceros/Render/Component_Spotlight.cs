/*
 * Builds a Rhino world spotlight in Grasshopper from an optional existing light and optional
 * per-property inputs, then reports every property of the result. A static constructor fills the
 * shared input and output definition arrays once, and SolveInstance walks the input array by a
 * running index, so the order of its reads must match the order of the definitions. Each property
 * of the new light takes the explicit input first, then the value from the supplied light, then a
 * fixed default. For falloffs above zero, intensity is multiplied by 1000 on the way in and
 * divided back on the way out, so the reported value matches what was entered.
 */
using Grasshopper.Kernel;
using Grasshopper.Kernel.Parameters;
using Grasshopper.Kernel.Types;
using Rhino;
using Rhino.Geometry;
using IOComponents.Properties;
using System;
using System.Drawing;
using static Rhino.Geometry.Light;
using static System.Enum;

namespace IOComponents.Rhinoceros.Render
{
  /// <summary>
  /// Grasshopper component that creates or edits a spotlight. Every input is optional, so any
  /// subset can override a light that is passed in.
  /// </summary>
  public class Component_Spotlight : ZuiComponent
  {
    /// <summary>
    /// Filled once by the static constructor and shared by all instances. SolveInstance reads and
    /// writes by position in these arrays.
    /// </summary>
    static readonly ParamDefinition[] inputs;
    static readonly ParamDefinition[] outputs;

    public override GH_Exposure Exposure => GH_Exposure.quinary | GH_Exposure.obscure;
    /// <summary>
    /// Grasshopper identifies the component in saved definitions by this Guid, so it has to stay
    /// unchanged.
    /// </summary>
    public override Guid ComponentGuid => new Guid("{d0d871b2-d974-4f35-9d31-d584cf2e7493}");
    protected override Bitmap Icon => Resources.SpotLight_24x24;

    public Component_Spotlight()
      : base("Spotlight", "Spotlight", "Spotlight", ModuleOptions.ComponentsCategory, ModuleOptions.SceneSubcategory) { }

    protected override ParamDefinition[] Inputs => inputs;
    protected override ParamDefinition[] Outputs => outputs;

    static Component_Spotlight()
    {
      // The Spotlight parameter is the binding input, and the rest are per-property overrides.
      // Reordering entries here also requires reordering the reads in SolveInstance.
      inputs = new ParamDefinition[]
      {
        new ParamDefinition(new Param_Light{Name = "Spotlight", NickName = "S", Description = "The Rhino spotlight", Optional = true}, ParamRelevance.Binding),
        new ParamDefinition(new Param_Point{Name = "Location", NickName = "L", Description = "Location of the spotlight", Optional = true}, ParamRelevance.Primary),
        new ParamDefinition(new Param_Point{Name = "Target", NickName = "T", Description = "Location of the spotlight target", Optional = true}, ParamRelevance.Primary),
        new ParamDefinition(new Param_Boolean {Name = "Enabled", NickName = "E", Description = "Defines if the light is turned on (True) or off (False)", Optional = true }, ParamRelevance.Secondary),
        new ParamDefinition(new Param_Colour{Name = "Colour", NickName = "C", Description = "Diffuse color", Optional = true}, ParamRelevance.Secondary),
        new ParamDefinition(new Param_Number{Name = "Intensity", NickName = "I", Description = $"Light intensity{Environment.NewLine}[0.0..∞)", Optional = true, Minimum = 0.0, Maximum = double.PositiveInfinity, Validate = Param_Number.Validator.Error}, ParamRelevance.Secondary),
        new ParamDefinition(new Param_Number{Name = "Shadow Intensity", NickName = "Si", Description = $"Shadow intensity{Environment.NewLine}[0.0..1.0]", Optional = true, Minimum = 0.0, Maximum = 1.0, Validate = Param_Number.Validator.Error}, ParamRelevance.Secondary),
        new ParamDefinition(new Param_Number{Name = "Spotlight Hardness", NickName = "H", Description = $"Spotlight hardness{Environment.NewLine}[0.0..1.0]", Optional = true, Minimum = 0.0, Maximum = 1.0, Validate = Param_Number.Validator.Error}, ParamRelevance.Primary),
        new ParamDefinition(new Param_Number{Name = "Spotlight Angle", NickName = "A", Description = "Spotlight angle", Optional = true, AngleParameter = true, UseDegrees = true, Minimum = 0.0, Maximum = 0.25, Validate = Param_Number.Validator.Error}, ParamRelevance.Primary),
        new ParamDefinition(new Param_Integer{Name = "Falloff", NickName = "F", Description = $@"Falloff: 
{(int)Attenuation.Constant:D}) Constant
{(int)Attenuation.Linear:D}) Linear
{(int)Attenuation.InverseSquared:D}) Inverse Squared
", Optional = true }, ParamRelevance.Secondary)
      };

      // Mirrors the inputs one for one, so the outputs can be written with the same positional
      // index scheme.
      outputs = new ParamDefinition[]
      {
        new ParamDefinition(new Param_Light{Name = "Spotlight", NickName = "S", Description = "The Rhino spotlight"}, ParamRelevance.Binding),
        new ParamDefinition(new Param_Point{Name = "Location", NickName = "L", Description = "Location of the spotlight"}, ParamRelevance.Primary),
        new ParamDefinition(new Param_Point{Name = "Target", NickName = "T", Description = "Location of the spotlight target"}, ParamRelevance.Primary),
        new ParamDefinition(new Param_Boolean {Name = "Enabled", NickName = "E", Description = "Defines if the light is turned on (True) or off (False)"}, ParamRelevance.Secondary),
        new ParamDefinition(new Param_Colour{Name = "Colour", NickName = "C", Description = "Diffuse color"}, ParamRelevance.Secondary),
        new ParamDefinition(new Param_Number{Name = "Intensity", NickName = "I", Description = $"Light intensity{Environment.NewLine}[0.0..∞)"}, ParamRelevance.Secondary),
        new ParamDefinition(new Param_Number{Name = "Shadow Intensity", NickName = "Si", Description = $"Shadow intensity{Environment.NewLine}[0.0..1.0]"}, ParamRelevance.Secondary),
        new ParamDefinition(new Param_Number{Name = "Spotlight Hardness", NickName = "H", Description = $"Spotlight hardness{Environment.NewLine}[0.0..1.0]"}, ParamRelevance.Primary),
        new ParamDefinition(new Param_Number{Name = "Spotlight Angle", NickName = "A", Description = $"Spotlight angle", AngleParameter = true, UseDegrees = true}, ParamRelevance.Primary),
        new ParamDefinition(new Param_Integer{Name = "Falloff", NickName = "F", Description = $@"Falloff: 
{(int)Attenuation.Constant:D}) Constant
{(int)Attenuation.Linear:D}) Linear
{(int)Attenuation.InverseSquared:D}) Inverse Squared
"}, ParamRelevance.Secondary),
      };
    }

    protected override void SolveInstance(IGH_DataAccess DA)
    {
      // Running index into inputs; each read advances it by one.
      int p = 0;
      // A failed read ends the solve at once with no outputs. A missing optional input comes back
      // as null.
      if (!TryGetData<GH_Light>(DA, inputs[p++].Param.Name, out var spotlight)) { return; }
      if (!TryGetData<Point3d>(DA, inputs[p++].Param.Name, out var location)) { return; }
      if (!TryGetData<Point3d>(DA, inputs[p++].Param.Name, out var target)) { return; }
      if (!TryGetData<bool>(DA, inputs[p++].Param.Name, out var enabled)) { return; }
      if (!TryGetData<Color>(DA, inputs[p++].Param.Name, out var colour)) { return; }
      if (!TryGetData<double>(DA, inputs[p++].Param.Name, out var intensity)) { return; }
      if (!TryGetData<double>(DA, inputs[p++].Param.Name, out var shadowIntensity)) { return; }
      if (!TryGetData<double>(DA, inputs[p++].Param.Name, out var hotspot)) { return; }
      if (!TryGetRadians(DA, inputs[p++].Param.Name, out var spotlightAngle)) { return; }
      if (!TryGetData<Attenuation>(DA, inputs[p++].Param.Name, out var falloff)) { return; }
      // If no input carries a value, nothing is built or output.
      if (spotlight is null && location is null && target is null && enabled is null && colour is null && intensity is null && shadowIntensity is null && hotspot is null && spotlightAngle is null && falloff is null) { return; }

      // With a source light but no target, the target becomes that light's aim point. Example:
      // light at (0,0,10) with direction (0,0,-10) gives a target of (0,0,0).
      if (spotlight != null && target is null)
      {
        var t = spotlight?.Value?.Location;
        var d = spotlight?.Value?.Direction;
        target = (t + d);
      }

      var m_light = new GH_Light(new Light());
      m_light.Value.LightStyle = LightStyle.WorldSpot;
      // Location falls back to the source light's location, then to the world origin.
      m_light.Value.Location = location ?? (spotlight?.Value?.Location ?? Point3d.Origin);
      // Direction is target minus location only when both are known. Example: a derived target
      // (0,0,0) and a new location (5,0,10) give (-5,0,-10), so a moved light keeps aiming at the
      // old point.
      if (location.HasValue && target.HasValue)
      {
        m_light.Value.Direction = target.Value - location.Value;
      }
      else if ((spotlight?.Value) != null)
      {
        m_light.Value.Direction = spotlight?.Value?.Direction ?? -Vector3d.ZAxis * 10.0;
      }
      else
      {
        // With no light and no location/target pair, the light points straight down at length 10.
        m_light.Value.Direction = -Vector3d.ZAxis * 10.0;
      }

      m_light.Value.IsEnabled = enabled ?? (spotlight?.Value?.IsEnabled ?? true);
      m_light.Value.Diffuse = colour ?? (spotlight?.Value?.Diffuse ?? Color.White);
      // Falloff must be set here, before intensity, because the intensity scaling below checks it.
      m_light.Value.AttenuationType = falloff ?? (spotlight?.Value?.AttenuationType ?? 0);

      if (intensity.HasValue)
      {
        // Negative values become 0, and +∞ becomes double.MaxValue.
        intensity = RhinoMath.Clamp(intensity.Value, 0.0, double.MaxValue);
      }

      // Multiplication binds tighter than ??, so only an explicit intensity is scaled. Example: 2
      // with a falloff above zero becomes 2000, while an inherited intensity is kept as is.
      m_light.Value.Intensity = intensity * (m_light.Value.AttenuationType > 0 ? 1000.0 : 1.0) ?? (spotlight?.Value?.Intensity ?? 1.0);
      if (shadowIntensity.HasValue)
      {
        // Shadow intensity is clamped to 0..1. If no value is given, it falls back to the source
        // light, then to 1.0.
        shadowIntensity = RhinoMath.Clamp(shadowIntensity.Value, 0.0, 1.0);
      }
      m_light.Value.ShadowIntensity = shadowIntensity ?? (spotlight?.Value?.ShadowIntensity ?? 1.0);
      if (hotspot.HasValue)
      {
        // Hardness is clamped to 0..1 and stored as the light's HotSpot, with a default of 0.5.
        hotspot = RhinoMath.Clamp(hotspot.Value, 0.0, 1.0);
      }
      m_light.Value.HotSpot = hotspot ?? (spotlight?.Value?.HotSpot ?? 0.5);
      // The default cone angle is 45 degrees, stored in radians.
      m_light.Value.SpotAngleRadians = spotlightAngle ?? (spotlight?.Value?.SpotAngleRadians ?? RhinoMath.ToRadians(45.0));
      m_light.Value.AttenuationType = falloff ?? (spotlight?.Value?.AttenuationType ?? 0);

      // An integer that is not a member of Attenuation, such as 5, produces the warning "'5' is
      // not a valid falloff value", and no outputs are set.
      if (!IsDefined(typeof(Attenuation), m_light.Value.AttenuationType))
      {
        AddRuntimeMessage(GH_RuntimeMessageLevel.Warning, $"'{(int)m_light.Value.AttenuationType}' is not a valid falloff value");
        return;
      }

      // Outputs follow the same order as the definitions. Each value is passed as a delegate over
      // the finished light.
      int o = 0;
      TrySetData(DA, outputs[o++].Param.Name, () => m_light);
      TrySetData(DA, outputs[o++].Param.Name, () => m_light.Value.Location);
      // The target is reconstructed as location plus direction.
      TrySetData(DA, outputs[o++].Param.Name, () => m_light.Value.Location + m_light.Value.Direction);
      TrySetData(DA, outputs[o++].Param.Name, () => m_light.Value.IsEnabled);
      TrySetData(DA, outputs[o++].Param.Name, () => m_light.Value.Diffuse);
      // Dividing by the same factor used on input returns the user-facing intensity. Example: 2000
      // stored with a falloff above zero reports 2.
      TrySetData(DA, outputs[o++].Param.Name, () => m_light.Value.Intensity / (m_light.Value.AttenuationType > 0 ? 1000.0 : 1.0));
      TrySetData(DA, outputs[o++].Param.Name, () => m_light.Value.ShadowIntensity);
      TrySetData(DA, outputs[o++].Param.Name, () => m_light.Value.HotSpot);
      // The angle is written through the radians helper, matching how it was read with
      // TryGetRadians.
      TrySetRadians(DA, outputs[o++].Param.Name, () => m_light.Value.SpotAngleRadians);
      TrySetData(DA, outputs[o++].Param.Name, () => m_light.Value.AttenuationType);
    }
  }
}
