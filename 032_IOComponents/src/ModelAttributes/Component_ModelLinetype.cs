/*
 * Builds or edits a Rhino model linetype definition from Grasshopper inputs and splits it back
 * into its properties on the outputs. SolveInstance reads the inputs in the order of the static
 * inputs array. It starts from the attributes of an incoming linetype, or from empty attributes,
 * and overwrites only the properties that received a value. It then turns the result back into a
 * linetype goo for the outputs. VariableParameterMaintenance narrows the unit choices on the Width
 * Units input whenever that parameter is present.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Linq;
using Grasshopper.Kernel;
using Grasshopper.Kernel.Parameters;
using Grasshopper.Rhinoceros;
using Grasshopper.Rhinoceros.Drafting;
using Grasshopper.Rhinoceros.Drafting.Params;
using Grasshopper.Rhinoceros.Params;
using Rhino;
using Rhino.DocObjects;
using Rhino.Geometry;

namespace IOComponents.ModelAttributes
{
    public class Component_ModelLinetype : ZuiComponent
    {
        public override GH_Exposure Exposure => GH_Exposure.secondary;
        /// <summary>
        /// The GUID is how Grasshopper finds this component in saved definitions, so it must stay
        /// the same once it has been published.
        /// </summary>
        public override Guid ComponentGuid => new Guid("{40abbc84-7bc1-4b05-bb32-10976d2e7157}");

        protected override Bitmap Icon => UIUtility.LoadSVG("LinetypeAttribute");

        public Component_ModelLinetype() : base
        (
            "Model Linetype",
            "Linetype",
            "Model Linetype",
            ModuleOptions.ComponentsCategory,
            ModuleOptions.DraftingSubcategory
        )
        { }

        /// <summary>
        /// Narrows the Width Units input to screen and paper related units after the base
        /// maintenance has run. IndexOfInputParam gives a negative index when the parameter is
        /// absent, so in that case the block is skipped.
        /// </summary>
        public override void VariableParameterMaintenance()
        {
            base.VariableParameterMaintenance();

            if (Params.IndexOfInputParam("Width Units") is int widthUnitsIndex && widthUnitsIndex >= 0)
                if (Params.Input[widthUnitsIndex] is Param_ModelUnitSystem widthUnitsParameter)
                    widthUnitsParameter.Values = new GH_ModelUnitSystem[]
                    {
                        GH_ModelUnitSystem.Pixels,
                        GH_ModelUnitSystem.DocumentUnits,
                        (GH_ModelUnitSystem) UnitSystem.Millimeters,
                        (GH_ModelUnitSystem) UnitSystem.Centimeters,
                        (GH_ModelUnitSystem) UnitSystem.Mils,
                        (GH_ModelUnitSystem) UnitSystem.Inches,
                        (GH_ModelUnitSystem) UnitSystem.PrinterPoints,
                        (GH_ModelUnitSystem) UnitSystem.PrinterPicas,
                    };
        }

        /// <summary>
        /// Both arrays are static, so every instance of the component shares the same parameter
        /// definitions. Their order is the order SolveInstance reads and writes by index.
        /// </summary>
        protected override ParamDefinition[] Inputs => inputs;
        protected override ParamDefinition[] Outputs => outputs;

        private static double Lerp(double x, double y, double t) =>
            x * (1 - t) + y * t;

        /// <summary>
        /// Reads, validates and merges the inputs, then writes every output from the resulting
        /// element. With only the linetype input present, Params.Input.Count is 1, so the merge
        /// block is skipped and the component just splits the incoming linetype.
        /// </summary>
        protected override void SolveInstance(IGH_DataAccess DA)
        {
            // Inputs are addressed by position in the inputs array. Each i++ must line up with one
            // entry there, so reordering the array or these lines mismatches the names.
            var i = 0;

            // Only the linetype and name reads can stop the solve. The remaining reads ignore
            // their result, and a value that comes back null is treated as not supplied.
            if (!TryGetData(DA, inputs[i++].Param.Name, out GH_ModelLinetype element)) return;
            if (!TryGetData<string>(DA, inputs[i++].Param.Name, out var name)) return;
            TryGetDataList(DA, inputs[i++].Param.Name, out double?[] segments);
            TryGetData(DA, inputs[i++].Param.Name, out LineCapStyle? capStyle);
            TryGetData(DA, inputs[i++].Param.Name, out LineJoinStyle? joinStyle);
            TryGetData(DA, inputs[i++].Param.Name, out double? width);
            TryGetData(DA, inputs[i++].Param.Name, out GH_ModelUnitSystem widthUnits);
            TryGetDataList(DA, inputs[i++].Param.Name, out double?[] taperWidths);
            TryGetDataList(DA, inputs[i++].Param.Name, out double?[] taperPositions);

            // Captured before element is reassigned below. A linetype built purely from style
            // inputs, with neither a source linetype nor a name, is still passed to the split
            // outputs but is withheld from the first output.
            var valid = !(element is null && name is null);

            if (this.Params.Input.Count > 1)
            {
                // The hint is shown only when something is actually connected, so an empty
                // component stays silent.
                if (!valid && this.Params.Input.Sum(x => x.SourceCount) > 0)
                    AddRuntimeMessage(GH_RuntimeMessageLevel.Remark, "Assign a text to 'Name' input in order to create a new linetype.");

                // The name is checked before any attributes are touched, so an invalid name
                // produces an error and no outputs at all.
                if (name != null && !ModelComponent.IsValidComponentName(name))
                {
                    AddRuntimeMessage(GH_RuntimeMessageLevel.Error, $"'{name}' is not a valid linetype name.");
                    return;
                }

                // The value comes in through an integer parameter, so any integer can arrive here.
                // Enum.IsDefined rejects numbers that match no declared cap style.
                if (capStyle.HasValue && !Enum.IsDefined(typeof(LineCapStyle), capStyle.Value))
                {
                    AddRuntimeMessage(GH_RuntimeMessageLevel.Error, $"'{capStyle.Value}' is not a valid line cap style value");
                    return;
                }

                if (joinStyle.HasValue && !Enum.IsDefined(typeof(LineJoinStyle), joinStyle.Value))
                {
                    AddRuntimeMessage(GH_RuntimeMessageLevel.Error, $"'{joinStyle.Value}' is not a valid line join style value");
                    return;
                }

                // This remark only informs the user. The full position and width lists are still
                // used unchanged when the taper points are built below.
                if (taperPositions?.Length > 3)
                    AddRuntimeMessage(
                        GH_RuntimeMessageLevel.Remark,
                        "Only extrem Taper Positions and maximum Taper Width will be interpolated."
                    );

                if (taperWidths?.Length > 3)
                    AddRuntimeMessage(
                        GH_RuntimeMessageLevel.Remark,
                        "Only extrem Taper Positions and maximum Taper Width will be interpolated."
                    );

                // Copies the incoming linetype's attributes when there is one, so unconnected
                // inputs keep that linetype's values. Otherwise editing starts from empty
                // attributes.
                var attr = element?.ToAttributes() ?? new GH_ModelLinetype.Attributes();

                if (name != null)
                    attr.Name = name;

                // Entries are filtered through WhereHasValue before they are stored. A null list
                // leaves the existing segments untouched.
                if (segments != null)
                    attr.Segments = segments.WhereHasValue().ToArray();

                if (capStyle.HasValue)
                    attr.CapStyle = capStyle;

                if (joinStyle.HasValue)
                    attr.JoinStyle = joinStyle;

                // An explicit unit is set before the width and taper steps run. Their ??= then
                // leaves it as given.
                if (!(widthUnits is null))
                    attr.WidthUnits = widthUnits;

                // Setting a constant width clears any taper points inherited from the source
                // linetype. The width and taper representations replace each other here.
                if (width.HasValue)
                {
                    // Document units are used only when the attributes carry no unit yet, either
                    // from the source linetype or from the Width Units input.
                    attr.WidthUnits ??= GH_ModelUnitSystem.DocumentUnits;
                    attr.Width = width;
                    attr.TaperPoints = Array.Empty<Point2d>();
                }

                // This runs after the width step, so when both width and taper lists are given,
                // the taper points assigned here are kept over the cleared array.
                if (!(taperPositions is null && taperWidths is null))
                {
                    attr.WidthUnits ??= GH_ModelUnitSystem.DocumentUnits;
                    var pointStream = default(IEnumerable<Point2d>);

                    // With both lists, ZipOrLast pairs each position with a width into (X =
                    // position, Y = width). A null entry becomes NaN rather than being dropped.
                    if (!(taperPositions is null || taperWidths is null))
                        pointStream = taperPositions.ZipOrLast(taperWidths, (Position, Width) => new Point2d(Position ?? double.NaN, Width ?? double.NaN));
                    else if (!(taperWidths is null))
                        if (taperWidths.Length == 1)
                            pointStream = new Point2d[] { new Point2d(0.5, taperWidths[0] ?? double.NaN) };
                        else
                            pointStream = taperWidths.Select((Width, Index) => new Point2d((Index) / (double)(taperWidths.Length - 1d), Width ?? double.NaN));

                    // When only positions are supplied, pointStream stays null, so TaperPoints is
                    // set to null instead of keeping its previous value.
                    attr.TaperPoints = pointStream?.ToArray();
                }

                // The as cast gives null if ToGoo returns some other goo type. In that case every
                // output below is left empty.
                element = attr.ToGoo() as GH_ModelLinetype;
            }

            // Outputs are written by position in the outputs array, the same way the inputs were
            // read.
            var output = 0;

            // The value is supplied through a delegate. The first output is filled only when a
            // source linetype or a name was provided.
            TrySetData(DA, outputs[output++].Param.Name, () => valid ? element : null);
            // The name is read through GH_ModelContent, which the cast here treats as the type
            // that carries Name.
            TrySetData(DA, outputs[output++].Param.Name, () => (element as GH_ModelContent)?.Name);
            TrySetDataList(DA, outputs[output++].Param.Name, () => element?.Segments);
            TrySetData(DA, outputs[output++].Param.Name, () => element?.CapStyle);
            TrySetData(DA, outputs[output++].Param.Name, () => element?.JoinStyle);
            TrySetData(DA, outputs[output++].Param.Name, () => element?.Width);
            TrySetData(DA, outputs[output++].Param.Name, () => element?.WidthUnits);
            // Taper points store width in Y and position in X. The width output therefore takes Y,
            // and the position output on the next line takes X.
            TrySetDataList(DA, outputs[output++].Param.Name, () => element?.TaperPoints?.Select(x => x.Y));
            TrySetDataList(DA, outputs[output++].Param.Name, () => element?.TaperPoints?.Select(x => x.X));
        }

        /// <summary>
        /// Each entry pairs a parameter with its relevance. The index order here is the contract
        /// SolveInstance depends on. All inputs are optional, so the linetype, the name or any
        /// single property can be supplied alone.
        /// </summary>
        private static readonly ParamDefinition[] inputs = new ParamDefinition[]
        {
            new ParamDefinition
            (
                new Param_ModelLinetype()
                {
                    Name = "Model Linetype",
                    NickName = "L",
                    Description = "The Rhino model linetype",
                    Optional = true,
                },
                relevance: ParamRelevance.Binding
            ),
            new ParamDefinition
            (
                new Param_String()
                {
                    Name  = "Name",
                    NickName = "N",
                    Description = "The name of the linetype",
                    Optional = true,
                },
                relevance: ParamRelevance.Primary
            ),
            new ParamDefinition
            (
                new Param_Number()
                {
                    Name = "Segments",
                    NickName = "S",
                    Description = "A list of segment lengths in millimeters. " +
                                  "Positive values are interpretted as a line. " +
                                  "Negative values are interpretted as a gap. " +
                                  "If left empty or undefined, the linetype will be continuous.",
                    Optional = true,
                    Access = GH_ParamAccess.list
                },
                relevance: ParamRelevance.Primary
            ),
            new ParamDefinition
            (
                new Param_Integer()
                {
                    Name = "Cap Style",
                    NickName = "Cs",
                    Description = "Cap Style: \r\n" +
                                  $"{LineCapStyle.Round:D}) Round\r\n" +
                                  $"{LineCapStyle.Flat:D}) Flat\r\n" +
                                  $"{LineCapStyle.Square:D}) Square",
                    Optional = true,
                },
                relevance: ParamRelevance.Primary
            ),
            new ParamDefinition
            (
                new Param_Integer()
                {
                    Name = "Join Style",
                    NickName = "Js",
                    Description = "Join Style: \r\n" +
                                  $"{LineJoinStyle.Round:D}) Round\r\n" +
                                  $"{LineJoinStyle.Miter:D}) Miter\r\n" +
                                  $"{LineJoinStyle.Bevel:D}) Bevel",
                    Optional = true,
                },
                relevance: ParamRelevance.Primary
            ),
            new ParamDefinition
            (
                new Param_Number()
                {
                    Name = "Width",
                    NickName = "W",
                    Description = "The linetype width when no taper points are defined",
                    Optional = true,
                },
                relevance: ParamRelevance.Primary
            ),
            new ParamDefinition
            (
                new Param_ModelUnitSystem()
                {
                    Name = "Width Units",
                    NickName = "Wu",
                    Description = "The line width values will use these units to determine the size of the line on the screen.",
                    Optional = true,
                },
                relevance: ParamRelevance.Primary
            ),
            new ParamDefinition
            (
                new Param_Number()
                {
                    Name = "Taper Widths",
                    NickName = "Tw",
                    Description = "The line width assigned to the corresponding taper position",
                    Access = GH_ParamAccess.list,
                    Optional = true,
                },
                relevance: ParamRelevance.Secondary
            ),
            new ParamDefinition
            (
                new Param_Number()
                {
                    Name = "Taper Positions",
                    NickName = "Tp",
                    Description = "The normalized position [0-1] along the length of a curve to apply the taper width",
                    Access = GH_ParamAccess.list,
                    Optional = true,
                },
                relevance: ParamRelevance.Secondary
            ),
        };

        /// <summary>
        /// Mirrors the inputs one to one, so a linetype produced here can be split and fed back in.
        /// Taper widths and positions come out as parallel lists taken from the Y and X of each
        /// taper point.
        /// </summary>
        private static readonly ParamDefinition[] outputs = new ParamDefinition[]
        {
            new ParamDefinition
            (
                new Param_ModelLinetype()
                {
                    Name = "Model Linetype",
                    NickName = "L",
                    Description = "The Rhino model linetype"
                },
                relevance: ParamRelevance.Binding
            ),
            new ParamDefinition
            (
                new Param_String()
                {
                    Name  = "Name",
                    NickName = "N",
                    Description = "The name of the linetype"
                },
                relevance: ParamRelevance.Primary
            ),
            new ParamDefinition
            (
                new Param_Number()
                {
                    Name = "Segments",
                    NickName = "S",
                    Description = "A list of segment lengths in millimeters. " +
                                  "Positive values are interpretted as a line. " +
                                  "Negative values are interpretted as a gap. " +
                                  "If the parameter is empty or undefined, the line will be continuous.",
                    Access = GH_ParamAccess.list
                },
                relevance: ParamRelevance.Primary
            ),
            new ParamDefinition
            (
                new Param_Integer()
                {
                    Name = "Cap Style",
                    NickName = "Cs",
                    Description = "Cap Style: \r\n" +
                                  $"{LineCapStyle.Round:D}) Round\r\n" +
                                  $"{LineCapStyle.Flat:D}) Flat\r\n" +
                                  $"{LineCapStyle.Square:D}) Square",
                },
                relevance: ParamRelevance.Primary
            ),
            new ParamDefinition
            (
                new Param_Integer()
                {
                    Name = "Join Style",
                    NickName = "Js",
                    Description = "Join Style: \r\n" +
                                  $"{LineJoinStyle.Round:D}) Round\r\n" +
                                  $"{LineJoinStyle.Miter:D}) Miter\r\n" +
                                  $"{LineJoinStyle.Bevel:D}) Bevel",
                },
                relevance: ParamRelevance.Primary
            ),
            new ParamDefinition
            (
                new Param_Number()
                {
                    Name = "Width",
                    NickName = "W",
                    Description = "The linetype width when no taper points are defined",
                    Optional = true,
                },
                relevance: ParamRelevance.Primary
            ),
            new ParamDefinition
            (
                new Param_ModelUnitSystem()
                {
                    Name = "Width Units",
                    NickName = "Wu",
                    Description = "The line width values will use these units to determine the size of the line on the screen."
                },
                relevance: ParamRelevance.Primary
            ),
            new ParamDefinition
            (
                new Param_Number()
                {
                    Name = "Taper Widths",
                    NickName = "Tw",
                    Description = "The linetype width assigned to the corresponding taper position",
                    Access = GH_ParamAccess.list,
                    Optional = true,
                },
                relevance: ParamRelevance.Secondary
            ),
            new ParamDefinition
            (
                new Param_Number()
                {
                    Name = "Taper Positions",
                    NickName = "Tp",
                    Description = "The normalized position [0-1] along the length of a curve to apply the taper width",
                    Access = GH_ParamAccess.list,
                    Optional = true,
                },
                relevance: ParamRelevance.Secondary
            )
        };
    }
}
