/*
 * Builds or edits a Rhino angular dimension from an arc, an offset, text, a style and five groups
 * of settings, then writes every property of the result back out on matching outputs. The static
 * input and output tables fix both the parameter layout and the order in which SolveInstance reads
 * and writes values. SolveInstance either passes the incoming dimension straight through, or
 * copies it (or makes a default one), fits it to the arc, layers the settings onto its overrides
 * and wraps it again.
 */
using System;
using System.Drawing;
using System.Linq;
using GH_IO.Serialization;

using Grasshopper.Rhinoceros.Annotations;
using Grasshopper.Rhinoceros.Annotations.Params;

using Rhino.Geometry;

namespace IOComponents.Rhinoceros.Annotations
{
    public sealed class Component_AngularDimensionFromArc : Component_Annotation
    {
        /// <summary>
        /// SolveInstance reads these through a running index, so the entry order must match the
        /// order of its TryGetData calls. Each value is looked up by the entry's Name. Every input
        /// is optional, so any subset can drive the component.
        /// </summary>
        readonly static ZuiComponent.ParamDefinition[] inputs = new ZuiComponent.ParamDefinition[]
        {
            new ZuiComponent.ParamDefinition(new Grasshopper.Kernel.Parameters.Param_AngularDimension() { Name = "Angle Dimension", NickName = "D", Description = "The Rhino anglular dimension", Optional = true}, ZuiComponent.ParamRelevance.Binding),
            new ZuiComponent.ParamDefinition(new Grasshopper.Kernel.Parameters.Param_Arc() { Name = "Arc", NickName = "A", Description = "Arc guide", Optional = true, Hidden = true}, ZuiComponent.ParamRelevance.Binding),
            new ZuiComponent.ParamDefinition(new Grasshopper.Kernel.Parameters.Param_Number() { Name = "Offset", NickName = "O", Description = "Dimension offset", Optional = true}, ZuiComponent.ParamRelevance.Binding),
            new ZuiComponent.ParamDefinition(new Grasshopper.Kernel.Parameters.Param_String() { Name = "Text Override", NickName = "T", Description = "Dimension text. If left empty the length of the dimension will be used.", Optional = true}, ZuiComponent.ParamRelevance.Secondary),
            new ZuiComponent.ParamDefinition(new Grasshopper.Rhinoceros.Annotations.Params.Param_ModelAnnotationStyle() { Name = "Style", NickName = "As", Description = "The annotation style.", Optional = true}, ZuiComponent.ParamRelevance.Primary),
            new ZuiComponent.ParamDefinition(new Grasshopper.Rhinoceros.Annotations.Params.Param_AnnotationTextSettings() { Name = "Text Settings", NickName = "Te", Description = "Text Settings", Optional = true}, ZuiComponent.ParamRelevance.Secondary),
            new ZuiComponent.ParamDefinition(new Grasshopper.Rhinoceros.Annotations.Params.Param_AnnotationDimensionSettings() { Name = "Dimension Settings", NickName = "Di", Description = "Dimension Settings", Optional = true}, ZuiComponent.ParamRelevance.Secondary),
            new ZuiComponent.ParamDefinition(new Grasshopper.Rhinoceros.Annotations.Params.Param_AnnotationArrowSettings() { Name = "Arrow Settings", NickName = "Ar", Description = "Arrow Settings", Optional = true}, ZuiComponent.ParamRelevance.Secondary),
            new ZuiComponent.ParamDefinition(new Grasshopper.Rhinoceros.Annotations.Params.Param_AnnotationUnitsSettings() { Name = "Units Settings", NickName = "Un", Description = "Units Settings", Optional = true}, ZuiComponent.ParamRelevance.Secondary),
            new ZuiComponent.ParamDefinition(new Grasshopper.Rhinoceros.Annotations.Params.Param_AnnotationToleranceSettings() { Name = "Tolerance Settings", NickName = "To", Description = "Tolerance Settings", Optional = true}, ZuiComponent.ParamRelevance.Secondary),
        };

        /// <summary>
        /// Mirrors the inputs by name and order. SolveInstance writes these with its own running
        /// index, so inserting or moving an entry shifts every later value.
        /// </summary>
        readonly static ZuiComponent.ParamDefinition[] outputs = new ZuiComponent.ParamDefinition[]
        {
            new ZuiComponent.ParamDefinition(new Grasshopper.Kernel.Parameters.Param_AngularDimension() { Name = "Angle Dimension", NickName = "D", Description = "The Rhino anglular dimension" }, ZuiComponent.ParamRelevance.Binding),
            new ZuiComponent.ParamDefinition(new Grasshopper.Kernel.Parameters.Param_Arc() { Name = "Arc", NickName = "A", Description = "Arc guide", Hidden = true}, ZuiComponent.ParamRelevance.Binding),
            new ZuiComponent.ParamDefinition(new Grasshopper.Kernel.Parameters.Param_Number() { Name = "Offset", NickName = "O", Description = "Dimension offset" }, ZuiComponent.ParamRelevance.Binding),
            new ZuiComponent.ParamDefinition(new Grasshopper.Kernel.Parameters.Param_String() { Name = "Text Override", NickName = "T", Description = "Dimension text. If left empty the length of the dimension will be used." }, ZuiComponent.ParamRelevance.Secondary),
            new ZuiComponent.ParamDefinition(new Grasshopper.Rhinoceros.Annotations.Params.Param_ModelAnnotationStyle() { Name = "Style", NickName = "As", Description = "The annotation style." }, ZuiComponent.ParamRelevance.Primary),
            new ZuiComponent.ParamDefinition(new Grasshopper.Rhinoceros.Annotations.Params.Param_AnnotationTextSettings() { Name = "Text Settings", NickName = "Te", Description = "Text Settings" }, ZuiComponent.ParamRelevance.Secondary),
                    new ZuiComponent.ParamDefinition(new Grasshopper.Rhinoceros.Annotations.Params.Param_AnnotationDimensionSettings() { Name = "Dimension Settings", NickName = "Di", Description = "Dimension Settings" }, ZuiComponent.ParamRelevance.Secondary),
            new ZuiComponent.ParamDefinition(new Grasshopper.Rhinoceros.Annotations.Params.Param_AnnotationArrowSettings() { Name = "Arrow Settings", NickName = "Ar", Description = "Arrow Settings" }, ZuiComponent.ParamRelevance.Secondary),
            new ZuiComponent.ParamDefinition(new Grasshopper.Rhinoceros.Annotations.Params.Param_AnnotationUnitsSettings() { Name = "Units Settings", NickName = "Un", Description = "Units Settings" }, ZuiComponent.ParamRelevance.Secondary),
            new ZuiComponent.ParamDefinition(new Grasshopper.Rhinoceros.Annotations.Params.Param_AnnotationToleranceSettings() { Name = "Tolerance Settings", NickName = "To", Description = "Tolerance Settings" }, ZuiComponent.ParamRelevance.Secondary),
        };

        public override Grasshopper.Kernel.GH_Exposure Exposure => Grasshopper.Kernel.GH_Exposure.primary | Grasshopper.Kernel.GH_Exposure.obscure;
        /// <summary>
        /// Identifies the component in saved definitions, so it must not change.
        /// </summary>
        public override Guid ComponentGuid => new Guid("{14a26cd3-abe2-4651-b1f9-0b9177bcc220}");
        protected override Bitmap Icon => BitmapExtension.LoadSVG("ArcDimension");

        /// <summary>
        /// Passes an explicit subcategory, so the base class's default subcategory is not used
        /// here.
        /// </summary>
        public Component_AngularDimensionFromArc()
            : base("Angle Dimension (Arc)", "DimAngle-A", "Angle Dimension From Arcs", ModuleOptions.ComponentsCategory, "Annotations")
        {
        }

        protected override ZuiComponent.ParamDefinition[] Inputs => inputs;

        protected override ZuiComponent.ParamDefinition[] Outputs => outputs;

        protected override void SolveInstance(Grasshopper.Kernel.IGH_DataAccess DA)
        {
            // Advances once per read below. Each read uses inputs[a].Param.Name, so the calls must
            // stay in table order.
            int a = 0;

            // A failed read ends the solution before any output is set.
            if (this.TryGetData<Grasshopper.Kernel.Types.GH_AngularDimension>(DA, inputs[a++].Param.Name, out var dimension) == false) return;
            if (this.TryGetData<Rhino.Geometry.Arc>(DA, inputs[a++].Param.Name, out var arc) == false) return;
            if (this.TryGetData<double>(DA, inputs[a++].Param.Name, out var offset) == false) return;
            if (this.TryGetData<string>(DA, inputs[a++].Param.Name, out var text) == false) return;
            if (this.TryGetData<ModelAnnotationStyle>(DA, inputs[a++].Param.Name, out var style) == false) return;
            if (this.TryGetData<AnnotationTextSettings>(DA, inputs[a++].Param.Name, out var textSettings) == false) return;
            if (this.TryGetData<AnnotationDimensionSettings>(DA, inputs[a++].Param.Name, out var dimensionSettings) == false) return;
            if (this.TryGetData<AnnotationArrowSettings>(DA, inputs[a++].Param.Name, out var arrowSettings) == false) return;
            if (this.TryGetData<AnnotationUnitsSettings>(DA, inputs[a++].Param.Name, out var unitsSettings) == false) return;
            if (this.TryGetData<AnnotationToleranceSettings>(DA, inputs[a++].Param.Name, out var toleranceSettings) == false) return;
            // When none of the inputs other than the dimension holds a value, the incoming
            // dimension, which may be null, goes to the outputs unmodified.
            if (AnyHasValue(arc, offset, text, style, textSettings, dimensionSettings, arrowSettings, unitsSettings, toleranceSettings))
            {

                {
                    // Works on a duplicate so the upstream dimension object is left untouched. A
                    // null input, or a value that is not an AngularDimension, leaves d null.
                    var d = dimension?.Value?.Duplicate() as AngularDimension;

                    if (d is null)
                    {
                        // A missing offset becomes 0 here, and that value is also used later when
                        // the arc radius is enlarged.
                        offset ??= 0.0;
                        // The default dimension is a quarter arc on world XY with radius
                        // max(offset, epsilon); an offset of 5 gives radius 5 spanning 0 to π/2.
                        // The second argument works out to 0 for any offset, since offset minus
                        // max(offset, epsilon) is never positive.
                        d = new AngularDimension(new Arc(new Circle(Plane.WorldXY, Math.Max(offset.Value, double.Epsilon)), Math.PI / 2), Math.Max(0, offset.Value - Math.Max(offset.Value, double.Epsilon)));

                        // For a zero or negative offset, the dimension line is placed at the plane
                        // origin. This makes r below equal 0, so arc recovery switches to the
                        // definition points.
                        if (offset < double.Epsilon)
                            d.DimlinePoint = Point2d.Origin;
                    }

                    if (arc is null)
                    {
                        // Without an arc input, the guide arc is rebuilt from the dimension in its
                        // plane coordinates. The radius is the distance from the dimension line
                        // point to the center. The span comes from the angles, about the plane
                        // origin, of the arrow points, or of the definition points when r is 0.
                        var p = d.DimlinePoint;
                        var c = d.CenterPoint;
                        var r = p.DistanceTo(c);
                        var p0 = r == 0.0 ? d.DefPoint1 : d.ArrowPoint1;
                        var p1 = r == 0.0 ? d.DefPoint2 : d.ArrowPoint2;
                        var angle = new Interval(Math.Atan2(p0.Y, p0.X), Math.Atan2(p1.Y, p1.X));
                        // Atan2 returns values in (-π, π], so a span that crosses the negative X
                        // axis would come out reversed. For a start of 3.0 and an end of -3.0, the
                        // end becomes about 3.283, giving a 0.283 radian arc.
                        if (angle.T1 < angle.T0)
                            angle.T1 += 2.0 * Math.PI;

                        arc = new Arc(new Circle(d.Plane, r), angle);
                    }

                    if (arc.Value.Plane.IsValid)
                    {
                        d.Plane = arc.Value.Plane;

                        // Arc is a struct, so a2 is a copy. Enlarging its radius by the offset
                        // leaves the guide arc itself unchanged.
                        var a2 = arc.Value;
                        a2.Radius += offset ?? 0;

                        // With a real offset, the guide arc's end points become the extension-line
                        // origins, and the enlarged arc's points place the arrows and the
                        // dimension line. Otherwise the arc's center, end points and midpoint are
                        // used directly.
                        if (Math.Abs(a2.Radius - arc.Value.Radius) > Rhino.RhinoMath.ZeroTolerance)
                        {
                            d.AdjustFromPoints(arc.Value.Plane, arc.Value.StartPoint, arc.Value.EndPoint, a2.StartPoint, a2.EndPoint, a2.MidPoint);
                        }
                        else
                        {
                            // Offset is at 0 so we can simply adjust
                            d.AdjustFromPoints(arc.Value.Plane, arc.Value.Center, arc.Value.StartPoint, arc.Value.EndPoint, arc.Value.MidPoint);
                        }
                    }
                    else
                    {
                        // Returning here sets no outputs, so downstream parameters get no data for
                        // this solution.
                        AddRuntimeMessage(Grasshopper.Kernel.GH_RuntimeMessageLevel.Error, "Arc plane is not valid.");
                        return;
                    }

                    // Starts from the incoming dimension's overrides, so any settings not given on
                    // the inputs are kept.
                    var styleOverrides = dimension?.Overrides;

                    if (AnyHasValue(textSettings, dimensionSettings, arrowSettings, unitsSettings, toleranceSettings))
                    {
                        // Each non-null settings input replaces only its own group. For example, a
                        // new arrow setting leaves the existing text settings in place.
                        var overrides = styleOverrides?.ToAttributes() ?? new ModelAnnotationStyle.Attributes();

                        if (!(textSettings is null))
                            overrides.TextSettings = textSettings;
                        if (!(dimensionSettings is null))
                            overrides.DimensionSettings = dimensionSettings;
                        if (!(arrowSettings is null))
                            overrides.ArrowSettings = arrowSettings;
                        if (!(unitsSettings is null))
                            overrides.UnitsSettings = unitsSettings;
                        if (!(toleranceSettings is null))
                            overrides.ToleranceSettings = toleranceSettings;

                        styleOverrides = overrides;
                    }

                    // The style input takes precedence over the incoming dimension's style; if
                    // neither is present, null is passed.
                    dimension = new Grasshopper.Kernel.Types.GH_AngularDimension(d, style ?? dimension?.Style);

                    if (!(styleOverrides is null))
                        dimension.Overrides = styleOverrides;

                    // Only a null text keeps the current text; an empty string is applied as
                    // given.
                    if (!(text is null))
                        dimension.PlainText = text;

                    // Wrapped text is wrapped again so its line breaks follow the text and
                    // settings just applied.
                    if (dimension?.Value?.TextIsWrapped == true)
                    {
                        dimension.Value.WrapText();
                    }
                }
            }

            if (!(dimension is null))
            {
                // Values must be written in outputs-table order, since i advances once per call.
                // Each value is passed as a delegate. The settings groups are read through
                // Overrides, so a dimension without overrides yields null for them.
                int i = 0;
                this.TrySetData(DA, outputs[i++].Param.Name, () => dimension);
                this.TrySetData(DA, outputs[i++].Param.Name, () => dimension.Arc);
                this.TrySetData(DA, outputs[i++].Param.Name, () => dimension.Offset);
                this.TrySetData(DA, outputs[i++].Param.Name, () => dimension.PlainText);
                this.TrySetData(DA, outputs[i++].Param.Name, () => dimension.Style);
                this.TrySetData(DA, outputs[i++].Param.Name, () => dimension.Overrides?.TextSettings);
                this.TrySetData(DA, outputs[i++].Param.Name, () => dimension.Overrides?.DimensionSettings);
                this.TrySetData(DA, outputs[i++].Param.Name, () => dimension.Overrides?.ArrowSettings);
                this.TrySetData(DA, outputs[i++].Param.Name, () => dimension.Overrides?.UnitsSettings);
                this.TrySetData(DA, outputs[i++].Param.Name, () => dimension.Overrides?.ToleranceSettings);
            }
        }
    }
}
