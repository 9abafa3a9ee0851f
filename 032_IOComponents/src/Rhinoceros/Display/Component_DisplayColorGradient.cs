/*
 * Builds or edits a display colour gradient from an optional incoming gradient plus optional start
 * point, end point, repeat, type and colour-stop inputs, then outputs the result together with
 * each of its properties. SolveInstance reads the inputs in declaration order and drops
 * out-of-range type and repeat values with a warning. It creates a blank gradient when properties
 * are supplied without one, and applies only the values that were supplied. Wrapping is not stored
 * as a flag but carried by a negative Repeat, so ToGradientType and ToIndex translate between the
 * 0 to 4 type index and a GradientType plus that sign.
 */
using System;
using System.Linq;

using Grasshopper.Kernel;
using Grasshopper.Kernel.Parameters;
using Grasshopper.Kernel.Types;
using Grasshopper.Rhinoceros.Display;
using Grasshopper.Rhinoceros.Display.Params;

using Rhino;
using Rhino.Geometry;
using Rhino.Display;

namespace IOComponents.Rhinoceros.Display
{
  public class Component_DisplayColorGradient : ZuiComponent
  {
    // LAYOUT ==================================================================

    private static readonly ParamDefinition[] inputs = new ParamDefinition[]
    {
      new ParamDefinition(new Param_DisplayColorGradient
      {
        Name        = "Gradient",
        NickName    = "G",
        Description = "Color Gradient",
        Optional    = true
      }, ParamRelevance.Binding),

      new ParamDefinition(new Param_Point
      {
        Name        = "Start Point",
        NickName    = "S",
        Description = "Start point of the color gradient",
        Optional    = true,
        Hidden      = true
      }, ParamRelevance.Primary),

      new ParamDefinition(new Param_Point
      {
        Name        = "End Point",
        NickName    = "E",
        Description = "End point of the color gradient",
        Optional    = true,
        Hidden      = true
      }, ParamRelevance.Primary),

      new ParamDefinition(new Param_Number
      {
        Name        = "Repeat",
        NickName    = "R",
        Description = "Repeat factor for gradient. [1.0, ∞)",
        Optional    = true
      }, ParamRelevance.Primary),

      new ParamDefinition(new Param_Integer
      {
        Name        = "Type",
        NickName    = "T",
        Description = "Gradient Type:\r\n0) Solid\r\n1) Linear Reflected\r\n2) Linear Wrapped\r\n3) Radial Reflected\r\n4) Radial Wrapped",
        Optional    = true
      }, ParamRelevance.Primary),

      new ParamDefinition(new Param_DisplayColorStop {
        Name        = "Colours",
        NickName    = "C",
        Description = "The colour stops used to define the gradient",
        Access      = GH_ParamAccess.list,
        Optional    = true,
      }, ParamRelevance.Primary),
    };

    /// <summary>
    /// Outputs mirror the inputs one for one, so results are written in the same index order used
    /// to read the inputs.
    /// </summary>
    private static readonly ParamDefinition[] outputs = new ParamDefinition[]
    {
      new ParamDefinition(new Param_DisplayColorGradient {
        Name        = "Gradient",
        NickName    = "G",
        Description = "Color Gradient",
      }, ParamRelevance.Binding),

      new ParamDefinition(new Param_Point
      {
        Name        = "Start Point",
        NickName    = "S",
        Description = "Start point of the color gradient",
        Hidden      = true
      }, ParamRelevance.Primary),

      new ParamDefinition(new Param_Point
      {
        Name        = "End Point",
        NickName    = "E",
        Description = "End point of the color gradient",
        Hidden      = true
      }, ParamRelevance.Primary),

      new ParamDefinition(new Param_Number
      {
        Name        = "Repeat",
        NickName    = "R",
        Description = "Repeat factor for gradient.",
      }, ParamRelevance.Primary),

      new ParamDefinition(new Param_Integer
      {
        Name        = "Type",
        NickName    = "T",
        Description = "Gradient Type:\r\n0) Solid\r\n1) Linear Reflected\r\n2) Linear Wrapped\r\n3) Radial Reflected\r\n4) Radial Wrapped",
      }, ParamRelevance.Primary),

      new ParamDefinition(new Param_DisplayColorStop {
        Name        = "Colours",
        NickName    = "C",
        Description = "The colour stops used to define the gradient",
        Access      = GH_ParamAccess.list
      }, ParamRelevance.Primary),
    };

    public override Guid ComponentGuid => new Guid("{298e0adf-625a-4207-9d0f-c22212480c4c}");
    protected override System.Drawing.Bitmap Icon => BitmapExtension.LoadSVG("ColorGradient");
    public override GH_Exposure Exposure => GH_Exposure.secondary;

    public Component_DisplayColorGradient() : base("Colour Gradient", "Colour Gradient", "Colour Gradient", ModuleOptions.ComponentsCategory, ModuleOptions.DraftingSubcategory) { }

    protected override ParamDefinition[] Inputs  => inputs;
    protected override ParamDefinition[] Outputs => outputs;

    // SOLUTION ================================================================

    protected override void SolveInstance(IGH_DataAccess DA)
    {
      // Each read advances index, so the order of these calls must match the order of the inputs
      // array.
      int index = 0;

      // When the gradient input cannot be read, the solution stops here and no output is set.
      if (!TryGetData(DA, inputs[index++].Param.Name, out ColorGradient gradient))
        return;

      TryGetData(DA, inputs[index++].Param.Name, out Point3d? start);
      TryGetData(DA, inputs[index++].Param.Name, out Point3d? end);
      TryGetData(DA, inputs[index++].Param.Name, out double?  repeat);
      TryGetData(DA, inputs[index++].Param.Name, out int?     type);

      TryGetDataList<ColorStop?>(DA, inputs[index++].Param.Name, out var stops);

      // An out-of-range type such as 7 is reported and then ignored, so the gradient keeps its
      // current type.
      if (type != null && (type < 0 || type > 4))
      {
        AddRuntimeMessage(GH_RuntimeMessageLevel.Warning, "Valid gradient type range is [0, 4].");
        type = null;
      }
      // A null repeat compares false here, so only a supplied value below 1, such as 0.5, is
      // reported and discarded.
      if (repeat < 1.0)
      {
        AddRuntimeMessage(GH_RuntimeMessageLevel.Warning, "Valid repeat range is [1.0, ∞).");
        repeat = null;
      }
      // If AnyHasValue finds none of the property inputs set, the incoming gradient is output
      // unchanged, or nothing at all is output when it is null.
      if (AnyHasValue(start, end, repeat, type, stops))
      {
        // A fresh gradient starts with Repeat 0, so wrap reads false. If only a type of 2 is
        // supplied, rep is 0 and the sign rewrite further down stores Repeat as -1.
        gradient ??= new ColorGradient
        {
          Repeat       = 0,
          GradientType = GradientType.None,
          StartPoint   = Point3d.Unset,
          EndPoint     = Point3d.Unset,
        };

        // The sign of Repeat encodes wrapping: -2 means a repeat of 2, wrapped.
        bool wrap = gradient.Repeat < 0;

        // The stored magnitude is reused when no repeat is given, so an existing Repeat of -3
        // gives rep 3. A repeat input of 2 gives 2, since values below 1 were already discarded.
        var rep = repeat != null ? Math.Max(Math.Abs(repeat.Value), 1.0) : Math.Abs(gradient.Repeat);

        // Types 1 to 4 set or clear wrap; type 0 leaves wrap as read from the old sign.
        if (type != null)
          gradient.GradientType = ToGradientType(type.Value, ref wrap);

        // The sign is rewritten when a repeat or a type is supplied, so a type change alone can flip
        // an existing repeat's wrapping. A wrapped repeat is at least 1, so its sign holds the wrap.
        if (repeat != null || type != null)
          gradient.Repeat = wrap ? -Math.Max(rep, 1.0) : rep;

        // Points are replaced only when supplied, so a newly created gradient keeps Point3d.Unset
        // ends unless both points are given.
        if (start != null) gradient.StartPoint = start.Value;
        if (end   != null) gradient.EndPoint   = end.Value;

        // Normalize the stop colours to a [0, 1] interval
        if (stops != null)
        {
          // Sorting first lets the first and last stops bound the interval, whatever order the
          // list arrived in.
          stops = stops.OrderBy(x => x.Value.Position).ToArray();
          var interval = new Interval(stops[0].Value.Position, stops[stops.Length - 1].Value.Position);

          for (int s = 0; s < stops.Length; ++s)
          {
            // Positions are remapped relative to the lowest and highest ones: stops at 2, 4 and 6
            // become 0, 0.5 and 1.
            stops[s] = new ColorStop(stops[s].Value.Color, interval.NormalizedParameterAt(stops[s].Value.Position));
          }

          gradient.SetColorStops(stops.Select(x => x.Value));
        }
      }

      // A separate counter walks the outputs array in its declaration order.
      int i = 0;

      if (gradient != null)
      {
        TrySetData(DA, outputs[i++].Param.Name, () => gradient);
        TrySetData(DA, outputs[i++].Param.Name, () => gradient.StartPoint);
        TrySetData(DA, outputs[i++].Param.Name, () => gradient.EndPoint);
        // The repeat output is always the magnitude, and the wrap carried by a negative sign shows
        // up in the type index instead. For example, Repeat -2 on a Linear gradient outputs a
        // repeat of 2 and a type of 2.
        TrySetData(DA, outputs[i++].Param.Name, () => Math.Abs(gradient.Repeat));
        TrySetData(DA, outputs[i++].Param.Name, () => ToIndex(gradient.GradientType, gradient.Repeat < 0));
        TrySetDataList(DA, outputs[i++].Param.Name, () => gradient.GetColorStops());
      }
    }

    /// <summary>
    /// Maps the 0 to 4 index to a type, sets wrapped for 2 and 4 and clears it for 1 and 3; 0 and any other value give
    /// None without touching wrapped.
    /// </summary>
    private static GradientType ToGradientType(int index, ref bool wrapped)
    {
      switch (index)
      {
        default: return GradientType.None;

        case 1: wrapped = false; return GradientType.Linear;
        case 2: wrapped = true; return GradientType.Linear;

        case 3: wrapped = false; return GradientType.Radial;
        case 4: wrapped = true; return GradientType.Radial;
      }
    }

    /// <summary>
    /// Acts as the inverse of ToGradientType: the wrap flag chooses between the reflected index (1
    /// or 3) and the wrapped one (2 or 4), and any type other than Linear or Radial maps to 0.
    /// </summary>
    private static int ToIndex(GradientType type, bool wrapped)
    {
      switch (type)
      {
        default: return 0;

        case GradientType.Linear: return wrapped ? 2 : 1;
        case GradientType.Radial: return wrapped ? 4 : 3;
      }
    }
  }
}
