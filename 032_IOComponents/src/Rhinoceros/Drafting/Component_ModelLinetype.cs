/*
 * Builds a Rhino model linetype from its attributes, changes selected attributes of an incoming
 * one, or splits one back into its attributes. SolveInstance reads the optional linetype and each
 * attribute input. If any attribute has a value, it copies the linetype's attributes (or starts
 * from defaults), overrides only the supplied ones and rebuilds the linetype. It then writes each
 * property to its output. Both parameter tables are read by position through an incrementing
 * index, so the read and write order in SolveInstance must match their order.
 * VariableParameterMaintenance attaches value pickers to the width-unit input and to the three
 * integer style inputs.
 */
using Grasshopper.Kernel;
using Grasshopper.Kernel.Parameters;
using Grasshopper.Rhinoceros;
using Grasshopper.Rhinoceros.Display;
using Grasshopper.Rhinoceros.Drafting;
using Grasshopper.Rhinoceros.Drafting.Params;
using Grasshopper.Rhinoceros.Params;
using Rhino.DocObjects;
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Linq;

namespace IOComponents.Rhinoceros.Drafting
{
  /// <summary>
  /// Grasshopper component whose parameters come from the two static ParamDefinition tables that
  /// the ZuiComponent base reads through Inputs and Outputs.
  /// </summary>
  public class Component_ModelLinetype : ZuiComponent
  {
    /// <summary>
    /// SolveInstance reads these ten inputs by position, with the Binding linetype at index 0.
    /// Inserting, removing or reordering an entry shifts every later read. The style descriptions
    /// print each enum member's numeric value with the D format, so the text follows the enum.
    /// </summary>
    private static readonly ParamDefinition[] inputs = new ParamDefinition[10]
    {
      new ParamDefinition(new Param_ModelLinetype()
      {
        Name = "Linetype",
        NickName = "L",
        Description = ("The Rhino model linetype"),
        Optional = true
      }, ParamRelevance.Binding),
      new ParamDefinition(new Param_String()
      {
        Name = "Name",
        NickName = "N",
        Description = ("The name of the linetype"),
        Optional = true
      }, ParamRelevance.Primary),
      new ParamDefinition(new Param_Number()
      {
        Name = "Segments",
        NickName = "S",
        Description = ("A list of segment lengths in millimeters. Positive values are interpreted as a line. Negative values are interpreted as a gap. If left empty or undefined, the linetype will be continuous."),
        Optional = true,
        Access = GH_ParamAccess.list
      }, ParamRelevance.Primary),
      new ParamDefinition(new Param_Integer()
      {
        Name = "Cap Style",
        NickName = "Cs",
        Description = ($"Cap Style: \r\n{LineCapStyle.Round:D}) Round\r\n" + $"{LineCapStyle.Flat:D}) Flat\r\n" + $"{LineCapStyle.Square:D}) Square"),
        Optional = true
      }, ParamRelevance.Primary),
      new ParamDefinition(new Param_Integer()
      {
        Name = "Join Style",
        NickName = "Js",
        Description = ($"Join Style: \r\n{LineJoinStyle.Round:D}) Round\r\n" + $"{LineJoinStyle.Miter:D}) Miter\r\n" + $"{LineJoinStyle.Bevel:D}) Bevel"),
        Optional = true
      }, ParamRelevance.Primary),
      new ParamDefinition(new Param_Number()
      {
        Name = "Width",
        NickName = "W",
        Description = ("The linetype width when no taper points are defined"),
        Optional = true
      }, ParamRelevance.Primary),
      new ParamDefinition(new Param_ModelUnitSystem()
      {
        Name = "Width Units",
        NickName = "Wu",
        Description = ("The line width values will use these units to determine the size of the line on the screen."),
        Optional = true
      }, ParamRelevance.Primary),
      new ParamDefinition(new Param_Number()
      {
        Name = "Taper Widths",
        NickName = "Tw",
        Description = ("The line width assigned to the corresponding taper position"),
        Access = GH_ParamAccess.list,
        Optional = true
      }, ParamRelevance.Secondary),
      new ParamDefinition(new Param_Number()
      {
        Name = "Taper Positions",
        NickName = "Tp",
        Description = ("The normalized position [0-1] along the length of a curve to apply the taper width"),
        Access = GH_ParamAccess.list,
        Optional = true
      }, ParamRelevance.Secondary),
      new ParamDefinition(new Param_Integer()
      {
        Name = "Scaling Style",
        NickName = "Ss",
        Description = ($"Display Scaling Style: \r\n{DisplayScalingStyle.Drafting:D}) Drafting (Segments are scaled acording to the viewport scale)\r\n" + $"{DisplayScalingStyle.Model:D}) Model (No scaling is applied to the segments)"),
        Optional = true
      }, ParamRelevance.Primary)
    };
    /// <summary>
    /// Mirrors the input table entry for entry; SolveInstance writes the outputs by position, so
    /// this order must match its write sequence.
    /// </summary>
    private static readonly ParamDefinition[] outputs = new ParamDefinition[10]
    {
      new ParamDefinition(new Param_ModelLinetype()
      {
        Name = "Linetype",
        NickName = "L",
        Description = ("The Rhino model linetype")
      }, ParamRelevance.Binding),
      new ParamDefinition(new Param_String()
      {
        Name = "Name",
        NickName = "N",
        Description = ("The name of the linetype")
      }, ParamRelevance.Primary),
      new ParamDefinition(new Param_Number()
      {
        Name = "Segments",
        NickName = "S",
        Description = ("A list of segment lengths in millimeters. Positive values are interpreted as a line. Negative values are interpreted as a gap. If the parameter is empty or undefined, the line will be continuous."),
        Access = GH_ParamAccess.list
      }, ParamRelevance.Primary),
      new ParamDefinition(new Param_Integer()
      {
        Name = "Cap Style",
        NickName = "Cs",
        Description = ($"Cap Style: \r\n{LineCapStyle.Round:D}) Round\r\n" + $"{LineCapStyle.Flat:D}) Flat\r\n" + $"{LineCapStyle.Square:D}) Square")
      }, ParamRelevance.Primary),
      new ParamDefinition(new Param_Integer()
      {
        Name = "Join Style",
        NickName = "Js",
        Description = ($"Join Style: \r\n{LineJoinStyle.Round:D}) Round\r\n" + $"{LineJoinStyle.Miter:D}) Miter\r\n" + $"{LineJoinStyle.Bevel:D}) Bevel")
      }, ParamRelevance.Primary),
      new ParamDefinition(new Param_Number()
      {
        Name = "Width",
        NickName = "W",
        Description = ("The linetype width when no taper points are defined"),
        Optional = true
      }, ParamRelevance.Primary),
      new ParamDefinition(new Param_ModelUnitSystem()
      {
        Name = "Width Units",
        NickName = "Wu",
        Description = ("The line width values will use these units to determine the size of the line on the screen.")
      }, ParamRelevance.Primary),
      new ParamDefinition(new Param_Number()
      {
        Name = "Taper Widths",
        NickName = "Tw",
        Description = ("The linetype width assigned to the corresponding taper position"),
        Access = GH_ParamAccess.list,
        Optional = true
      }, ParamRelevance.Secondary),
      new ParamDefinition(new Param_Number()
      {
        Name = "Taper Positions",
        NickName = "Tp",
        Description = ("The normalized position [0-1] along the length of a curve to apply the taper width"),
        Access = GH_ParamAccess.list,
        Optional = true
      }, ParamRelevance.Secondary),
      new ParamDefinition(new Param_Integer()
      {
        Name = "Scaling Style",
        NickName = "Ss",
        Description = ($"Display Scaling Style: \r\n{DisplayScalingStyle.Drafting:D}) Drafting (Segments are scaled acording to the viewport scale)\r\n" + $"{DisplayScalingStyle.Model:D}) Model (No scaling is applied to the segments)")
      }, ParamRelevance.Primary)
    };

    public override GH_Exposure Exposure => GH_Exposure.primary;

    /// <summary>
    /// Grasshopper identifies the component in saved definitions by this GUID, so it must not
    /// change.
    /// </summary>
    public override Guid ComponentGuid => new Guid("{40abbc84-7bc1-4b05-bb32-10976d2e7157}");

    protected override Bitmap Icon => BitmapExtension.LoadSVG("LinetypeAttribute");

    public Component_ModelLinetype()
      : base("Model Linetype", "Linetype", "Model Linetype", ModuleOptions.ComponentsCategory, ModuleOptions.DraftingSubcategory)
    {
    }

    /// <summary>
    /// Finds parameters by name rather than by position, and skips any input whose lookup returns a
    /// negative index. Each picker is rebuilt from scratch on every call.
    /// </summary>
    public override void VariableParameterMaintenance()
    {
      base.VariableParameterMaintenance();
      int widthUnitsIndex = this.Params.IndexOfInputParam("Width Units");
      // Restricts the unit picker to eight choices: screen pixels, model units, and six physical
      // units.
      if (widthUnitsIndex >= 0)
        (this.Params.Input[widthUnitsIndex] as Param_ModelUnitSystem).Values = new Grasshopper.Rhinoceros.ModelUnitSystem[8]
        {
          (Grasshopper.Rhinoceros.ModelUnitSystem) ModelUnitSystem.Value.Pixels,
          (Grasshopper.Rhinoceros.ModelUnitSystem) ModelUnitSystem.Value.ModelUnits,
          (Grasshopper.Rhinoceros.ModelUnitSystem) new ModelUnitSystem.Value(Rhino.UnitSystem.Millimeters, (string) null),
          (Grasshopper.Rhinoceros.ModelUnitSystem) new ModelUnitSystem.Value(Rhino.UnitSystem.Centimeters, (string) null),
          (Grasshopper.Rhinoceros.ModelUnitSystem) new ModelUnitSystem.Value(Rhino.UnitSystem.Mils, (string) null),
          (Grasshopper.Rhinoceros.ModelUnitSystem) new ModelUnitSystem.Value(Rhino.UnitSystem.Inches, (string) null),
          (Grasshopper.Rhinoceros.ModelUnitSystem) new ModelUnitSystem.Value(Rhino.UnitSystem.PrinterPoints, (string) null),
          (Grasshopper.Rhinoceros.ModelUnitSystem) new ModelUnitSystem.Value(Rhino.UnitSystem.PrinterPicas, (string) null)
        };
      int capIndex = this.Params.IndexOfInputParam("Cap Style");
      if (capIndex >= 0)
      {
        if (this.Params.Input[capIndex] is Param_Integer capStyle)
        {
          // Clearing first keeps repeated maintenance calls from stacking duplicate entries. The
          // literal integers pair with the enum values printed in the input description.
          capStyle.ClearNamedValues();
          capStyle.AddNamedValue("Round", 0);
          capStyle.AddNamedValue("Flat", 1);
          capStyle.AddNamedValue("Square", 2);
        }
      }
      int joinIndex = this.Params.IndexOfInputParam("Join Style");
      if (joinIndex >= 0)
      {
        if (this.Params.Input[joinIndex] is Param_Integer joinStyle)
        {
          joinStyle.ClearNamedValues();
          joinStyle.AddNamedValue("Round", 0);
          joinStyle.AddNamedValue("Miter", 1);
          joinStyle.AddNamedValue("Bevel", 2);
        }
      }
      int scalingIndex = this.Params.IndexOfInputParam("Scaling Style");
      // Returning early is harmless here because the scaling-style picker is the last step of the
      // method.
      if (scalingIndex < 0 || !(this.Params.Input[scalingIndex] is Param_Integer scalingStyle))
        return;
      scalingStyle.ClearNamedValues();
      scalingStyle.AddNamedValue("Drafting", 0);
      scalingStyle.AddNamedValue("Model", 1);
    }

    protected override ParamDefinition[] Inputs => Component_ModelLinetype.inputs;

    protected override ParamDefinition[] Outputs => Component_ModelLinetype.outputs;

    /// <summary>
    /// Renames any parameter still called "Model Linetype" to "Linetype" before the base class
    /// runs. SolveInstance looks parameters up by the names in the tables, and a parameter under
    /// the other name would not match.
    /// </summary>
    public override void AddedToDocument(GH_Document document)
    {
      IGH_Param inputParam = this.Params.Input.FirstOrDefault<IGH_Param>(x => x.Name == "Model Linetype");
      if (inputParam != null)
        inputParam.Name = "Linetype";
      IGH_Param outputParam = this.Params.Output.FirstOrDefault<IGH_Param>(x => x.Name == "Model Linetype");
      if (outputParam != null)
        outputParam.Name = "Linetype";
      base.AddedToDocument(document);
    }

    protected override void SolveInstance(IGH_DataAccess DA)
    {
      // Each read post-increments this index, so the sequence of reads below must follow the
      // inputs table exactly.
      int index = 0;
      ModelLinetype linetype;
      // If reading the linetype or the name reports failure, the solve ends with no outputs set.
      if (!this.TryGetData<ModelLinetype>(DA, Component_ModelLinetype.inputs[index++].Param.Name, out linetype))
        return;
      string name;
      if (!this.TryGetData<string>(DA, Component_ModelLinetype.inputs[index++].Param.Name, out name))
        return;
      double?[] segments;
      // The success results of the remaining reads are ignored; an input that supplies nothing
      // leaves its variable null, and later steps test for that.
      this.TryGetDataList<double?>(DA, Component_ModelLinetype.inputs[index++].Param.Name, out segments);
      LineCapStyle? capStyle;
      this.TryGetData<LineCapStyle>(DA, Component_ModelLinetype.inputs[index++].Param.Name, out capStyle);
      LineJoinStyle? joinStyle;
      this.TryGetData<LineJoinStyle>(DA, Component_ModelLinetype.inputs[index++].Param.Name, out joinStyle);
      double? width;
      this.TryGetData<double>(DA, Component_ModelLinetype.inputs[index++].Param.Name, out width);
      Grasshopper.Rhinoceros.ModelUnitSystem modelUnitSystem;
      this.TryGetData<Grasshopper.Rhinoceros.ModelUnitSystem>(DA, Component_ModelLinetype.inputs[index++].Param.Name, out modelUnitSystem);
      double?[] taperWidths;
      this.TryGetDataList<double?>(DA, Component_ModelLinetype.inputs[index++].Param.Name, out taperWidths);
      double?[] taperPositions;
      this.TryGetDataList<double?>(DA, Component_ModelLinetype.inputs[index++].Param.Name, out taperPositions);
      DisplayScalingStyle? scalingStyle;
      this.TryGetData<DisplayScalingStyle>(DA, Component_ModelLinetype.inputs[index++].Param.Name, out scalingStyle);
      // The linetype itself is not in this check, so a linetype wired in alone is passed straight
      // to the outputs unchanged (pure deconstruction).
      if (Component_ModelLinetype.AnyHasValue(name, segments, capStyle, joinStyle, width, modelUnitSystem, taperWidths, taperPositions, scalingStyle))
      {
        // An empty or null name skips validation; only a non-empty name is checked.
        if (!string.IsNullOrEmpty(name) && !ModelComponent.IsValidComponentName(name))
        {
          this.AddRuntimeMessage(GH_RuntimeMessageLevel.Error, $"'{name}' is not a valid linetype name.");
          return;
        }
        // Enum.IsDefined rejects integers that match no named member, for example 7 for a cap
        // style, and the solve stops with an error.
        if (capStyle.HasValue && !Enum.IsDefined(typeof (LineCapStyle), capStyle.Value))
        {
          this.AddRuntimeMessage(GH_RuntimeMessageLevel.Error, $"'{capStyle.Value}' is not a valid line cap style value");
          return;
        }
        if (joinStyle.HasValue && !Enum.IsDefined(typeof (LineJoinStyle), joinStyle.Value))
        {
          this.AddRuntimeMessage(GH_RuntimeMessageLevel.Error, $"'{joinStyle.Value}' is not a valid line join style value");
          return;
        }
        // Only a remark; the positions and widths counts are tested separately, so the same remark
        // can be added twice.
        if (taperPositions != null && taperPositions.Length > 3)
          this.AddRuntimeMessage(GH_RuntimeMessageLevel.Remark, "Only extreme taper positions and maximum taper width will be interpolated.");
        if (taperWidths?.Length > 3)
          this.AddRuntimeMessage(GH_RuntimeMessageLevel.Remark, "Only extreme taper positions and maximum taper width will be interpolated.");
        // Starting from the existing linetype's attributes keeps every property that no input
        // overrides.
        ModelLinetype.Attributes attributes = linetype?.ToAttributes() ?? new ModelLinetype.Attributes();
        if (name != null)
          attributes.Name = (ModelContentName) name;
        // OfType<double> drops null entries: [5, null, -2] becomes [5, -2]. An empty list gives an
        // empty array, which the Segments description treats as continuous.
        if (segments != null)
          attributes.Segments = segments.OfType<double>().ToArray<double>();
        if (capStyle.HasValue)
          attributes.CapStyle = capStyle;
        if (joinStyle.HasValue)
          attributes.JoinStyle = joinStyle;
        if (modelUnitSystem != null)
          attributes.WidthUnits = new ModelUnitSystem.Value?((ModelUnitSystem.Value) modelUnitSystem);
        // Setting a plain width clears the taper points. Width units fall back to model units only
        // when neither the input nor the existing linetype provided them.
        if (width.HasValue)
        {
          if (!attributes.WidthUnits.HasValue)
            attributes.WidthUnits = new ModelUnitSystem.Value?(ModelUnitSystem.Value.ModelUnits);
          attributes.Width = width;
          attributes.TaperPoints = Array.Empty<Rhino.Geometry.Point2d>();
        }
        // This block runs after the width block, so taper inputs replace the empty taper array set
        // there. It also defaults the width units.
        if (taperPositions != null || taperWidths != null)
        {
          if (!attributes.WidthUnits.HasValue)
            attributes.WidthUnits = new ModelUnitSystem.Value?(ModelUnitSystem.Value.ModelUnits);
          // If only positions are given, source stays null and the linetype's taper points end up
          // null.
          IEnumerable<Rhino.Geometry.Point2d> source = (IEnumerable<Rhino.Geometry.Point2d>) null;
          if (taperPositions != null && taperWidths != null)
          {
            // Pairs positions with widths by index, storing the position in X and the width in Y.
            // ZipLongest pads the shorter list, and the pads become NaN: positions [0, 1] with
            // widths [2] give (0, 2) and (1, NaN).
            source = taperPositions.ZipLongest<double?, double?, Rhino.Geometry.Point2d>(taperWidths, (Position, Width) => new Rhino.Geometry.Point2d(Position ?? double.NaN, Width ?? double.NaN));
          }
          else
          {
            if (taperWidths != null)
            {
              // A single width becomes one taper point at the middle of the curve, position 0.5.
              if (taperWidths.Length == 1)
                source = new Rhino.Geometry.Point2d[1]
                {
                  new Rhino.Geometry.Point2d(0.5, taperWidths[0].Value)
                };
              else
                source = taperWidths.Select<double?, Rhino.Geometry.Point2d>((Width, Index) => new Rhino.Geometry.Point2d(taperWidths.Length == 1 ? double.NaN : (double) Index / (double) (taperWidths.Length - 1), Width ?? double.NaN));
            }
          }
          // A null source stores null taper points rather than an empty array.
          attributes.TaperPoints = source?.ToArray<Rhino.Geometry.Point2d>();
        }
        if (scalingStyle.HasValue)
          attributes.ScalingStyle = scalingStyle;
        // If the rebuilt model data is not a ModelLinetype, the cast yields null and the check
        // below ends the solve.
        linetype = attributes.ToModelData() as ModelLinetype;
      }
      // Reached with null when no linetype was supplied and no attribute input had a value; in
      // that case no outputs are set.
      if (linetype == null)
        return;
      // Writes follow the outputs table order. Each value is passed as a lambda, so it is read
      // from the final linetype only when the helper asks for it.
      int outIndex = 0;
      this.TrySetData<ModelLinetype>(DA, Component_ModelLinetype.outputs[outIndex++].Param.Name, () => linetype);
      this.TrySetData<ModelContentName>(DA, Component_ModelLinetype.outputs[outIndex++].Param.Name, () => linetype.Name);
      this.TrySetDataList<double>(DA, Component_ModelLinetype.outputs[outIndex++].Param.Name, () => linetype.Segments);
      this.TrySetData<LineCapStyle?>(DA, Component_ModelLinetype.outputs[outIndex++].Param.Name, () => linetype.CapStyle);
      this.TrySetData<LineJoinStyle?>(DA, Component_ModelLinetype.outputs[outIndex++].Param.Name, () => linetype.JoinStyle);
      this.TrySetData<double?>(DA, Component_ModelLinetype.outputs[outIndex++].Param.Name, () => linetype.Width);
      this.TrySetData<ModelUnitSystem.Value?>(DA, Component_ModelLinetype.outputs[outIndex++].Param.Name, () => linetype.WidthUnits);
      // The Taper Widths output takes the Y of each taper point, matching how the points were
      // built above. A null taper array gives a null list.
      this.TrySetDataList<double>(DA, Component_ModelLinetype.outputs[outIndex++].Param.Name, () =>
      {
        var taperPoints = linetype.TaperPoints;
        return taperPoints == null ? (IEnumerable<double>) null : taperPoints.Select<Rhino.Geometry.Point2d, double>(x => x.Y);
      });
      // The Taper Positions output takes the X of each point, the normalized position along the
      // curve.
      this.TrySetDataList<double>(DA, Component_ModelLinetype.outputs[outIndex++].Param.Name, () =>
      {
        var taperPoints = linetype.TaperPoints;
        return taperPoints == null ? (IEnumerable<double>) null : taperPoints.Select<Rhino.Geometry.Point2d, double>(x => x.X);
      });
      this.TrySetData<DisplayScalingStyle?>(DA, Component_ModelLinetype.outputs[outIndex++].Param.Name, () => linetype.ScalingStyle);
    }
  }
}
