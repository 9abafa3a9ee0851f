/*
 * Builds or edits one hatch pattern line from an optional incoming line plus optional start,
 * direction, shift, offset and segment overrides, then splits the result back into its parts.
 * SolveInstance reads the inputs in array order and merges each supplied value into the attributes
 * taken from the incoming line. It then writes every field of those attributes to the outputs. The
 * 3D point and vector inputs are flattened into the line's 2D base point and angle, so their Z
 * parts are lost on the way through.
 */
using System;
using System.Linq;
using Grasshopper.Kernel;
using Grasshopper.Kernel.Types;
using Rhino;
using Rhino.Geometry;
using Rhino.UI.Gumball;
using Grasshopper.Rhinoceros.Drafting;
using Grasshopper.Rhinoceros.Drafting.Params;
using Grasshopper.Kernel.Parameters;

namespace IOComponents.Rhinoceros.Drafting
{
  public class Component_ModelHatchLine : ZuiComponent
  {
    /// <summary>
    /// SolveInstance reads these by stepping an index through this array, so inserting or
    /// reordering entries changes which value each read receives. Reads go by Name, which is unique
    /// here even though Start, Shift and Segments all share the nickname S.
    /// </summary>
    private static readonly ParamDefinition[] inputs =
    {
      new ParamDefinition
      (
        new Param_ModelHatchLine()
        {
          Name = "Hatch Line",
          NickName = "L",
          Description = "The hatch pattern line.",
          Optional = true,
        },
        relevance: ParamRelevance.Binding
      ),
      new ParamDefinition
      (
        new Param_Point()
        {
          Name = "Start",
          NickName = "S",
          Description = "The start point of the hatch line.",
          Optional = true
        },
        relevance: ParamRelevance.Primary
      ),
      new ParamDefinition
      (
        new Param_Vector()
        {
          Name = "Direction",
          NickName = "D",
          Description = "The tangent direction of the hatch line.",
          Optional = true
        },
        relevance: ParamRelevance.Primary
      ),
      new ParamDefinition
      (
        new Param_Number()
        {
          Name = "Shift",
          NickName = "S",
          Description = "Sets this lines 2D shift for segment repetitions. Shift of pattern over from line to line.",
          Optional = true
        },
        relevance: ParamRelevance.Primary
      ),
      new ParamDefinition
      (
        new Param_Number()
        {
          Name = "Offset",
          NickName = "O",
          Description = "Sets this lines 2D offset for line repetitions. Distance between each time the line you are defining repeats.",
          Optional = true
        },
        relevance: ParamRelevance.Primary
      ),
      new ParamDefinition
      (
        new Param_Number()
        {
          Name = "Segments",
          NickName = "S",
          Description = "A list of segment lengths. Positive values are interpretted as a line. Negative values are interpretted as a gap.",
          Optional = true,
          Access = GH_ParamAccess.list
        },
        relevance: ParamRelevance.Primary
      ),
    };

    /// <summary>
    /// Written in the same index order as the inputs are read; Start is hidden by default but still
    /// receives data.
    /// </summary>
    private static readonly ParamDefinition[] outputs =
    {
      new ParamDefinition
      (
        new Param_ModelHatchLine()
        {
          Name = "Hatch Line",
          NickName = "L",
          Description = "The hatch pattern line.",
        },
        relevance: ParamRelevance.Binding
      ),
      new ParamDefinition
      (
        new Param_Point()
        {
          Name = "Start",
          NickName = "S",
          Description = "The start point of the hatch line.",
          Hidden = true,
        },
        relevance: ParamRelevance.Primary
      ),
      new ParamDefinition
      (
        new Param_Vector()
        {
          Name = "Direction",
          NickName = "D",
          Description = "The tangent direction of the hatch line.",
        },
        relevance: ParamRelevance.Primary
      ),
      new ParamDefinition
      (
        new Param_Number()
        {
          Name = "Shift",
          NickName = "S",
          Description = "Sets this lines 2D shift for segment repetitions. Shift of pattern over from line to line.",
        },
        relevance: ParamRelevance.Primary
      ),
      new ParamDefinition
      (
        new Param_Number()
        {
          Name = "Offset",
          NickName = "O",
          Description = "Sets this lines 2D offset for line repetitions. Distance between each time the line you are defining repeats.",
        },
        relevance: ParamRelevance.Primary
      ),
      new ParamDefinition
      (
        new Param_Number()
        {
          Name = "Segments",
          NickName = "S",
          Description = "A list of segment lengths. Positive values are interpretted as a line. Negative values are interpretted as a gap.",
          Access = GH_ParamAccess.list
        },
        relevance: ParamRelevance.Primary
      )
    };

    public override       GH_Exposure Exposure    => GH_Exposure.tertiary | GH_Exposure.obscure;
    public override       Guid        ComponentGuid => new Guid("{3ed4d673-02f6-48f7-aa81-69587f83e201}");
    protected override    System.Drawing.Bitmap Icon => BitmapExtension.LoadSVG("HatchLineAttribute");
    
    public Component_ModelHatchLine()
    : base("Model Hatch Line", "Hatch Line", "Hatch Line", ModuleOptions.ComponentsCategory, ModuleOptions.DraftingSubcategory) { }

    protected override ParamDefinition[] Inputs  => inputs;
    protected override ParamDefinition[] Outputs => outputs;

    protected override void SolveInstance(IGH_DataAccess DA)
    {
      int input_index = 0;
      // A failed read of the incoming line stops the solve before any output is set; the later
      // reads ignore their result and rely on the null checks below.
      if (!TryGetData(DA, inputs[input_index++].Param.Name, out ModelHatchLine element)) return;
      TryGetData(DA, inputs[input_index++].Param.Name, out Point3d? start);
      TryGetData(DA, inputs[input_index++].Param.Name, out Vector3d? direction);
      TryGetData(DA, inputs[input_index++].Param.Name, out double? shift);
      TryGetData(DA, inputs[input_index++].Param.Name, out double? offset);
      TryGetDataList(DA, inputs[input_index++].Param.Name, out double[] segments);

      // An explicit Offset within ZeroTolerance is an error, because it is the spacing between
      // repeated lines; a near-zero spacing inherited from the incoming line or the defaults is
      // instead patched to 1 further down.
      if (offset != null && Math.Abs(offset.Value) < RhinoMath.ZeroTolerance)
      {
        AddRuntimeMessage(GH_RuntimeMessageLevel.Error, "Offset value must not equal zero");
        return;
      }

      var attributes = element?.ToAttributes() ?? default;
      if (start != null) attributes.Base = new Point2d(start.Value.X, start.Value.Y);
      // The direction is projected onto XY and measured counter-clockwise from the X axis about Z
      // in radians; for example (0, -1, 3) becomes (0, -1, 0) and yields 3π/2.
      if (direction != null) attributes.Angle = Vector3d.VectorAngle(Vector3d.XAxis, new Vector3d(direction.Value.X, direction.Value.Y, 0), Vector3d.ZAxis);
      // Shift and Offset share one Vector2d: Shift sets its X and Offset sets its Y, each keeping
      // the other component, so either can be overridden alone.
      if (shift != null) attributes.Offset = new Vector2d(shift.Value, attributes.Offset.Y);
      if (offset != null) attributes.Offset = new Vector2d(attributes.Offset.X, offset.Value);
      // Keeps the output spacing non-zero: any Y within ZeroTolerance left by the incoming line or
      // the defaults becomes 1, e.g. (0.5, 0) turns into (0.5, 1).
      if (Math.Abs(attributes.Offset.Y) < RhinoMath.ZeroTolerance) attributes.Offset = new Vector2d(attributes.Offset.X, 1);
      if (segments != null) attributes.Segments = segments;

      int output_index = 0;
      TrySetData(DA, outputs[output_index++].Param.Name, () => attributes);
      // The start point is rebuilt from the 2D base with Z set to 0.
      TrySetData(DA, outputs[output_index++].Param.Name, () => new Point3d(attributes.Base.X, attributes.Base.Y, 0));
      // Direction is regenerated from the angle as a unit vector in XY, so an input of (3, 3, 1)
      // comes back as about (0.707, 0.707, 0).
      TrySetData(DA, outputs[output_index++].Param.Name, () => new Vector3d(Math.Cos(attributes.Angle), Math.Sin(attributes.Angle), 0));
      TrySetData(DA, outputs[output_index++].Param.Name, () => attributes.Offset.X);
      TrySetData(DA, outputs[output_index++].Param.Name, () => attributes.Offset.Y);
      TrySetDataList(DA, outputs[output_index++].Param.Name, () => attributes.Segments);
    }
  }
}
