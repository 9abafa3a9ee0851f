/*
 * Builds or edits a single gradient colour stop from an optional incoming stop plus optional
 * colour and position inputs, and outputs the stop with its two parts. When no stop is connected,
 * Color.Empty and NaN mark the colour and position as unset. The outputs turn these markers into
 * null, so downstream parameters see no value for them. Supplied positions are clamped to the 0 to
 * 1 range before use.
 */
using System;
using Grasshopper.Kernel;
using Grasshopper.Rhinoceros.Display;
using Grasshopper.Rhinoceros.Display.Params;
using Grasshopper.Kernel.Parameters;

using Rhino;
using Rhino.Display;
using System.Drawing;

namespace IOComponents.Rhinoceros.Display
{
  public class Component_DisplayColorStop : ZuiComponent
  {
    // LAYOUT ==================================================================

    private static readonly ParamDefinition[] inputs = new ParamDefinition[]
    {
      new ParamDefinition(new Param_DisplayColorStop
      {
        Name        = "Color Stop",
        NickName    = "S",
        Description = "Color Stop is defined by a color at a given parameter",
        Optional    = true
      }, ParamRelevance.Binding),

      new ParamDefinition(new Param_Colour
      {
        Name        = "Colour",
        NickName    = "C",
        Description = "Colour",
        Optional    = true
      }, ParamRelevance.Primary),

      new ParamDefinition(new Param_Number
      {
        Name        = "Position",
        NickName    = "P",
        Description = "Numeric parameter of the colour [0.0..1.0]",
        Optional    = true
      }, ParamRelevance.Primary),
    };
    
    private static readonly ParamDefinition[] outputs = new ParamDefinition[]
    {
      new ParamDefinition(new Param_DisplayColorStop
      {
        Name        = "Color Stop",
        NickName    = "S",
        Description = "Color Stop is defined by a color at a given parameter",
      },
      ParamRelevance.Binding),

      new ParamDefinition(new Param_Colour
      {
        Name        = "Colour",
        NickName    = "C",
        Description = "Colour"
      }, ParamRelevance.Primary),

      new ParamDefinition(new Param_Number
      {
        Name        = "Position",
        NickName    = "P",
        Description = "Numeric parameter of the colour [0.0..1.0]"
      }, ParamRelevance.Primary),

    };

    public override Guid ComponentGuid => new Guid("{f0d3ee56-9425-4417-a39e-1b08327ef6a4}");
    protected override System.Drawing.Bitmap Icon => BitmapExtension.LoadSVG("ColorStop");
    public override GH_Exposure Exposure => GH_Exposure.secondary | GH_Exposure.obscure;

    public Component_DisplayColorStop() : base("Gradient Colour Stop", "Colour Stop", "Gradient Colour Stop", ModuleOptions.ComponentsCategory, ModuleOptions.DraftingSubcategory) { }

    protected override ParamDefinition[] Inputs  => inputs;
    protected override ParamDefinition[] Outputs => outputs;

    // SOLUTION ================================================================

    protected override void SolveInstance(IGH_DataAccess DA)
    {
      int index = 0;

      // If the stop input cannot be read, the solution returns before any output is set.
      if (!TryGetData(DA, inputs[index++].Param.Name, out ColorStop? stop))
        return;

      TryGetData(DA, inputs[index++].Param.Name, out Color?  color);
      TryGetData(DA, inputs[index++].Param.Name, out double? position);

      // ColorStop is a value type, so attributes is a copy and the edits below do not change the
      // incoming stop. A new stop marks both fields unset with Color.Empty and NaN.
      var attributes = stop ?? new ColorStop { Color = Color.Empty, Position = double.NaN };

      if (color    != null) attributes.Color = color.Value;
      // Out-of-range positions are clamped rather than rejected: 1.5 becomes 1 and -0.2 becomes 0.
      if (position != null) attributes.Position = RhinoMath.Clamp(position.Value, 0.0, 1.0);

      // index is reset so the same counter walks the outputs array from its first entry.
      index = 0;
      TrySetData(DA, outputs[index++].Param.Name, () => attributes);
      // An empty colour or a NaN position is output as null, so a stop built without that input
      // reports no value for it.
      TrySetData(DA, outputs[index++].Param.Name, () => !attributes.Color.IsEmpty ? attributes.Color : default(Color?));
      TrySetData(DA, outputs[index++].Param.Name, () => !double.IsNaN(attributes.Position) ? attributes.Position : default(double?));
    }
  }
}
