/*
 * Builds or edits a Rhino radial or diameter dimension from optional inputs and then breaks the
 * result back into its parts as outputs. SolveInstance reads every input by walking the static
 * inputs array in order. If any input other than the incoming dimension has a value, it works out
 * the dimension type, plane and points from the curve and points given, then merges the style and
 * settings overrides. The outputs are then written by walking the outputs array in the same way.
 * When the component is selected, DrawViewportWires draws a dashed circle for each dimension in
 * the first output.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using Grasshopper.Kernel;
using Grasshopper.Kernel.Parameters;
using Grasshopper.Kernel.Types;
using Grasshopper.Rhinoceros.Annotations;
using Grasshopper.Rhinoceros.Annotations.Params;
using Rhino;
using Rhino.Display;
using ApplicationSettings = Rhino.ApplicationSettings;
using Rhino.Geometry;

namespace IOComponents.Rhinoceros.Annotations
{
    /// <summary>
    /// Grasshopper component that wraps a RadialDimension in GH_RadialDimension and passes it both
    /// ways: in through the first input and out through the first output.
    /// </summary>
    public sealed class Component_RadialDimension : Component_Annotation
    {
        /// <summary>
        /// Input definitions. SolveInstance reads them with index++ in exactly this order, so
        /// inserting, removing or reordering an entry shifts every later read onto the wrong
        /// parameter. Every input is optional, which lets a bare dimension pass through unchanged.
        /// </summary>
        private static readonly ZuiComponent.ParamDefinition[] inputs = new ZuiComponent.ParamDefinition[]
        {
            new ZuiComponent.ParamDefinition(new Param_RadialDimension {Name = "Radial Dimension", NickName = "R", Description = "The Rhino radial dimension", Optional = true}, ZuiComponent.ParamRelevance.Binding),
            new ZuiComponent.ParamDefinition(new Param_Plane {Name = "Plane", NickName = "P", Description = "Plane that this annotation lies on.", Optional = true, Hidden = true}, ZuiComponent.ParamRelevance.Primary),
            new ZuiComponent.ParamDefinition(new Param_Curve{Name = "Curve", NickName = "C", Description = "The planar curve to assign the radius dimension.", Optional = true, Hidden = true, Reparameterize = true}, ZuiComponent.ParamRelevance.Primary),
            new ZuiComponent.ParamDefinition(new Param_Point{Name = "Curve Point", NickName = "Cp", Description = "The point on the curve to measure the radius or diameter from." + Environment.NewLine + "If the point does not fall on the curve, the closest point on the curve will be used.", Optional = true, Hidden = true}, ZuiComponent.ParamRelevance.Primary),
            new ZuiComponent.ParamDefinition(new Param_Point{Name = "Dimension Location", NickName = "Dl", Description = "The location of the end of the dimension leader." + Environment.NewLine + "Radius or diameter will be measured on this plane.", Optional = true, Hidden = true }, ZuiComponent.ParamRelevance.Primary),
            new ZuiComponent.ParamDefinition(new Param_String{Name = "Text Override", NickName = "T", Description = "Dimension text." + Environment.NewLine + "If left empty the radius or diameter measure will be used.", Optional = true}, ZuiComponent.ParamRelevance.Secondary),
            new ZuiComponent.ParamDefinition(new Param_Integer {Name = "Dimension Type", NickName = "Dt", Description = "Dimension type: \r\n" + $"{AnnotationType.Diameter:D}) Diameter\r\n" + $"{AnnotationType.Radius:D}) Radius", Optional = true}, ZuiComponent.ParamRelevance.Primary),
            new ZuiComponent.ParamDefinition(new Param_ModelAnnotationStyle {Name = "Style", NickName = "As", Description = "The annotation style.", Optional = true}, ZuiComponent.ParamRelevance.Primary),
            new ZuiComponent.ParamDefinition(new Param_AnnotationTextSettings {Name = "Text Settings", NickName = "Te", Description = "Text Settings", Optional = true}, ZuiComponent.ParamRelevance.Secondary),
            new ZuiComponent.ParamDefinition(new Param_AnnotationDimensionSettings {Name = "Dimension Settings", NickName = "Di", Description = "Dimension Settings", Optional = true}, ZuiComponent.ParamRelevance.Secondary),
            new ZuiComponent.ParamDefinition(new Param_AnnotationArrowSettings {Name = "Arrow Settings", NickName = "Ar", Description = "Arrow Settings", Optional = true}, ZuiComponent.ParamRelevance.Secondary),
            new ZuiComponent.ParamDefinition(new Param_AnnotationUnitsSettings {Name = "Units Settings", NickName = "Un", Description = "Units Settings", Optional = true}, ZuiComponent.ParamRelevance.Secondary),
            new ZuiComponent.ParamDefinition(new Param_AnnotationToleranceSettings{Name = "Tolerance Settings", NickName = "To", Description = "Tolerance Settings", Optional = true}, ZuiComponent.ParamRelevance.Secondary),
        };

        /// <summary>
        /// Output definitions, written by SolveInstance with index++ in this order. The three point
        /// outputs must stay together, because a failed Get3dPoints skips them with a single index
        /// += 3.
        /// </summary>
        private static readonly ZuiComponent.ParamDefinition[] outputs = new ZuiComponent.ParamDefinition[]
        {
            new ZuiComponent.ParamDefinition(new Param_RadialDimension {Name = "Radial Dimension", NickName = "R", Description = "The Rhino radial dimension"}, ZuiComponent.ParamRelevance.Binding),
            new ZuiComponent.ParamDefinition(new Param_Plane {Name = "Plane", NickName = "P", Description = "Plane that this annotation lies on.", Hidden = true}, ZuiComponent.ParamRelevance.Primary),
            new ZuiComponent.ParamDefinition(new Param_Point {Name = "Center Point", NickName = "Cp", Description = "The center point of the radius dimension.", Hidden = true }, ZuiComponent.ParamRelevance.Primary),
            new ZuiComponent.ParamDefinition(new Param_Point {Name = "Curve Point", NickName = "Cp", Description = "The point on the curve to measure the radius or diameter from.", Hidden = true }, ZuiComponent.ParamRelevance.Primary),
            new ZuiComponent.ParamDefinition(new Param_Point {Name = "Dimension Location", NickName = "Dl", Description = "The location of the end of the dimension leader.",Hidden = true}, ZuiComponent.ParamRelevance.Primary),
            new ZuiComponent.ParamDefinition(new Param_String {Name = "Text Override", NickName = "T", Description = "Dimension text."}, ZuiComponent.ParamRelevance.Secondary),
            new ZuiComponent.ParamDefinition(new Param_Integer {Name = "Dimension Type", NickName = "Dt", Description = "Dimension type: \r\n" + $"{AnnotationType.Diameter:D}) Diameter\r\n" + $"{AnnotationType.Radius:D}) Radius" }, ZuiComponent.ParamRelevance.Primary),
            new ZuiComponent.ParamDefinition(new Param_ModelAnnotationStyle {Name = "Style", NickName = "As", Description = "The annotation style."}, ZuiComponent.ParamRelevance.Primary),
            new ZuiComponent.ParamDefinition(new Param_AnnotationTextSettings {Name = "Text Settings", NickName = "Te", Description = "Text Settings" }, ZuiComponent.ParamRelevance.Secondary),
            new ZuiComponent.ParamDefinition(new Param_AnnotationDimensionSettings {Name = "Dimension Settings", NickName = "Di", Description = "Dimension Settings" }, ZuiComponent.ParamRelevance.Secondary),
            new ZuiComponent.ParamDefinition(new Param_AnnotationArrowSettings {Name = "Arrow Settings", NickName = "Ar", Description = "Arrow Settings" }, ZuiComponent.ParamRelevance.Secondary),
            new ZuiComponent.ParamDefinition(new Param_AnnotationUnitsSettings {Name = "Units Settings", NickName = "Un", Description = "Units Settings" }, ZuiComponent.ParamRelevance.Secondary),
            new ZuiComponent.ParamDefinition(new Param_AnnotationToleranceSettings {Name = "Tolerance Settings", NickName = "To", Description = "Tolerance Settings" }, ZuiComponent.ParamRelevance.Secondary)
        };

        public override GH_Exposure Exposure => GH_Exposure.primary;

        /// <summary>
        /// Fixed identifier that Grasshopper uses to recognise this component type in saved
        /// definitions, so it must not change.
        /// </summary>
        public override Guid ComponentGuid => new Guid("{eba95904-9ef5-40f8-8590-079055192299}");

        protected override System.Drawing.Bitmap Icon => BitmapExtension.LoadSVG("RadialDimension");

        /// <summary>
        /// Passes the name, nickname, description, category and the "Annotations" subcategory to
        /// the base constructor.
        /// </summary>
        public Component_RadialDimension()
            : base("Radial Dimension", "DimRadial",
                  "Radial Dimension",
                ModuleOptions.ComponentsCategory, "Annotations")
        {}

        /// <summary>
        /// Returns the same static array that SolveInstance indexes, so the order of the parameter
        /// list and the order of the reads always match.
        /// </summary>
        protected override ZuiComponent.ParamDefinition[] Inputs => inputs;
        protected override ZuiComponent.ParamDefinition[] Outputs => outputs;

        /// <summary>
        /// Reads the inputs, rebuilds the dimension only when some input other than the dimension
        /// itself is set, and then writes every output from the result.
        /// </summary>
        protected override void SolveInstance(IGH_DataAccess DA)
        {
            int index;

            // index walks the inputs array in step with the order of the TryGetData calls below.
            index = 0;
            // When a read fails, the method returns before any output is set.
            if (!TryGetData(DA, inputs[index++].Param.Name, out GH_RadialDimension dimension)) { return; };
            if (!TryGetData(DA, inputs[index++].Param.Name, out Plane? plane)) { return; }
            if (!TryGetData(DA, inputs[index++].Param.Name, out Curve crv)) { return; }
            if (!TryGetData(DA, inputs[index++].Param.Name, out Point3d? crvPt)) { return; }
            if (!TryGetData(DA, inputs[index++].Param.Name, out Point3d? dimLocation)) { return; }
            if (!TryGetData(DA, inputs[index++].Param.Name, out string textOverride)) { return; }
            // The integer input is read as a nullable AnnotationType, and its range is checked
            // below by the switch.
            if (!TryGetData(DA, inputs[index++].Param.Name, out AnnotationType? type)) { return; }
            if (!TryGetData(DA, inputs[index++].Param.Name, out ModelAnnotationStyle style)) { return; }
            if (!TryGetData(DA, inputs[index++].Param.Name, out AnnotationTextSettings? textSettings)) { return; }
            if (!TryGetData(DA, inputs[index++].Param.Name, out AnnotationDimensionSettings? dimSettings)) { return; }
            if (!TryGetData(DA, inputs[index++].Param.Name, out AnnotationArrowSettings? arrowSettings)) { return; }
            if (!TryGetData(DA, inputs[index++].Param.Name, out AnnotationUnitsSettings? unitSettings)) { return; }
            if (!TryGetData(DA, inputs[index++].Param.Name, out AnnotationToleranceSettings? toleranceSettings)) { return; }

            // 2) compute radial dimension
            if (AnyHasValue(plane, crv, crvPt, dimLocation, textOverride, type, style, textSettings, dimSettings, arrowSettings, unitSettings, toleranceSettings))
            {
                // Out-of-range integers are clamped into the enum span rather than rejected:
                // anything below Diameter becomes Diameter, anything above Radius becomes Radius.
                // A missing type keeps the incoming dimension's type, or defaults to Radius.
                type = (type ?? (dimension?.Value?.IsDiameterDimension == true ? Rhino.Geometry.AnnotationType.Diameter : Rhino.Geometry.AnnotationType.Radius)) switch
                {
                    < Rhino.Geometry.AnnotationType.Diameter => Rhino.Geometry.AnnotationType.Diameter,
                    > Rhino.Geometry.AnnotationType.Radius => Rhino.Geometry.AnnotationType.Radius,
                    var t => t
                };

                // A curve shorter than SqrtEpsilon, or an invalid one, stops the solve with a
                // warning and sets no outputs.
                if (crv is not null && (crv.IsShort(RhinoMath.SqrtEpsilon) || !crv.IsValid))
                {
                    AddRuntimeMessage(GH_RuntimeMessageLevel.Warning, "Curve is too short or invalid.");
                    return;
                }

                // Plane precedence runs from weakest to strongest: World XY, then the incoming
                // dimension's plane, then the Plane input.
                Plane pl = Plane.WorldXY;
                if (dimension?.Value is not null) { pl = dimension.Value.Plane; }
                if (plane.HasValue) { pl = plane.Value; }

                // Edits go to the copy from DuplicateShallow, not to the incoming value; the
                // as-cast gives null for any other annotation kind. If the requested type differs
                // from the copy's type, a new dimension is built from the copy's 3D center, radius
                // and dimline points and keeps its rich text.
                var radial = dimension?.Value.DuplicateShallow() as RadialDimension;
                // A different Dimension Type rebuilds the dimension from its current points and text.
                if (radial is not null && radial.IsDiameterDimension != (type.Value == Rhino.Geometry.AnnotationType.Diameter) && radial.Get3dPoints(out Point3d oldCenter, out Point3d oldRadius, out Point3d oldDimline, out Point3d _))
                    radial = new RadialDimension(type.Value, radial.Plane, oldCenter, oldRadius, oldDimline) { RichText = radial.RichText };
                // With no incoming dimension, a fresh one starts with all three points at the
                // plane origin, and the geometry block below moves them when a curve or point is
                // given.
                radial ??= new RadialDimension(type.Value, pl, Point3d.Origin, Point3d.Origin, Point3d.Origin);
                // The chosen plane is applied even to a rebuilt dimension, so the Plane input or
                // the incoming plane always takes effect.
                radial.Plane = pl;

                // Geometry is recomputed only when a curve, a curve point or a dimension location
                // is supplied. Otherwise the points of the duplicate stay as they are.
                if (crv is not null || crvPt.HasValue || dimLocation.HasValue)
                {
                    // World position of the current center, taken from its 2D coordinates on the
                    // dimension plane. It is the last fallback for the measured point.
                    var origin = radial.Plane.PointAt(radial.CenterPoint.X, radial.CenterPoint.Y);

                    // initial point = curve point, dimension location or start of curve
                    Point3d linePt = crvPt ?? dimLocation ?? crv?.PointAtStart ?? origin;
                    // Without a curve, a circle is made on the chosen plane around its origin
                    // through linePt. For example, with World XY and linePt (3,4,0) the circle has
                    // radius 5.
                    if (crv is null)
                        crv = new ArcCurve(new Circle(pl, pl.Origin.DistanceTo(linePt)));
                    else if (plane.HasValue)
                        crv = Curve.ProjectToPlane(crv, plane.Value) ?? crv;

                    // linePt is snapped to the nearest point on the curve. If ClosestPoint fails,
                    // the center stays at origin and the dimension plane stays unchanged.
                    if (crv.ClosestPoint(linePt, out double t))
                    {
                        // closest point to radius line
                        linePt = crv.PointAt(t);
                        // CurvatureAt returns a vector that points toward the center of curvature,
                        // with length 1/radius. So r here is the curvature, not the radius.
                        Vector3d xaxis = crv.TangentAt(t), normal = crv.CurvatureAt(t); double r = normal.Length;
                        // Near-zero curvature means there is no finite center. The center is put
                        // on the curve point, with the plane's Y axis along the tangent.
                        if (r < RhinoMath.SqrtEpsilon)
                        {
                            AddRuntimeMessage(GH_RuntimeMessageLevel.Remark, "Curve is almost linear and therefore has no curvature.");
                            origin = linePt;
                            radial.Plane = new Plane(origin, Vector3d.CrossProduct(xaxis, pl.ZAxis), xaxis);
                        }
                        else
                        {
                            // Dividing by r squared turns the curvature vector into the radius
                            // vector. For a circle of radius 5, the vector has length 0.2, and 0.2
                            // divided by 0.04 gives 5 toward the center.
                            origin = linePt + (normal / (r * r));
                            // X axis runs from the center out to the curve point and Y axis along
                            // the tangent, so the radius lies along the plane's X direction.
                            radial.Plane = new Plane(origin, linePt - origin, xaxis);
                        }
                    }

                    // When a Plane input exists, the computed origin is moved onto it and its axes
                    // replace the curve-derived ones. This keeps the dimension line on that plane.
                    if (plane.HasValue)
                    {
                        // Make sure dim-line is on plane
                        radial.Plane = new Plane(plane.Value.ClosestPoint(radial.Plane.Origin), plane.Value.XAxis, plane.Value.YAxis);
                    }

                    // The leader end is the Dimension Location if given, otherwise the measured
                    // curve point.
                    var radiusPoint = dimLocation.GetValueOrDefault(linePt);
                    // if radius point is same as the closest point to the curve, we move it out a bit.
                    if (radiusPoint.EpsilonEquals(linePt, RhinoMath.SqrtEpsilon))
                    {
                        var vec = linePt - origin;
                        vec.Unitize();
                        radiusPoint = radiusPoint + vec;
                    }
                    // If AdjustFromPoints fails, the three points are projected onto the dimension
                    // plane and stored directly as 2D plane coordinates.
                    if(!radial.AdjustFromPoints(radial.Plane, origin, linePt, radiusPoint, 0.0))
                    {
                        // Set the points directly on the dimension plane
                        radial.Plane.ClosestParameter(origin, out double u, out double v);
                        radial.Plane.ClosestParameter(linePt, out double ru, out double rv);
                        radial.Plane.ClosestParameter(radiusPoint, out double du, out double dv);
                        radial.CenterPoint = new Point2d(u, v);
                        radial.RadiusPoint = new Point2d(ru, rv);
                        radial.DimlinePoint = new Point2d(du, dv);
                    }
                }

                // Overrides start from the incoming dimension and are changed only if at least one
                // settings input is given.
                var overrides = dimension?.Overrides;
                if (AnyHasValue(textSettings, dimSettings, arrowSettings, unitSettings, toleranceSettings))
                {
                    // Existing overrides are converted to attributes, or defaults are used when
                    // there are none. Only the settings that were supplied are replaced, and the
                    // rest are kept.
                    var overs = overrides?.ToAttributes() ?? new ModelAnnotationStyle.Attributes();
                    if (textSettings is not null) { overs.TextSettings = textSettings; }
                    if (dimSettings is not null) { overs.DimensionSettings = dimSettings; }
                    if (arrowSettings is not null) { overs.ArrowSettings = arrowSettings; }
                    if (unitSettings is not null) { overs.UnitsSettings = unitSettings; }
                    if (toleranceSettings is not null) { overs.ToleranceSettings = toleranceSettings; }
                    overrides = (ModelAnnotationStyle)overs;
                }

                // The Style input wins over the incoming dimension's style, and either may be
                // null.
                dimension = new GH_RadialDimension(radial, style ?? dimension?.Style);
                if (overrides is not null) { dimension.Overrides = overrides; }
                // A null text means no input, which keeps the current text. Any non-null string,
                // including an empty one, replaces it.
                if (textOverride is not null) { dimension.PlainText = textOverride; }
                // Wrapped text is re-wrapped after the plain text or the geometry may have
                // changed.
                if (dimension?.Value?.TextIsWrapped == true) { dimension.Value.WrapText(); }
            }

            // 3) SET OUTPUTS
            var dim = dimension?.Value;
            // Nothing is output when there is no dimension at this point. This happens when the
            // inputs were all empty and no dimension came in.
            if (dim is not null)
            {
                // index walks the outputs array in step with the order of the TrySetData calls
                // below.
                index = 0;
                base.TrySetData(DA, outputs[index++].Param.Name, () => dimension);
                base.TrySetData(DA, outputs[index++].Param.Name, () => dim.Plane);
                // Each point is output as null when Get3dPoints reports it as invalid. When
                // Get3dPoints itself fails, the three point outputs are skipped.
                if (dim.Get3dPoints(out Point3d centerPt, out Point3d radiusPt, out Point3d dimLinePt, out Point3d _))
                {
                    base.TrySetData(DA, outputs[index++].Param.Name, () => !centerPt.IsValid ? default : (Point3d?)centerPt);
                    base.TrySetData(DA, outputs[index++].Param.Name, () => !radiusPt.IsValid ? default : (Point3d?)radiusPt);
                    base.TrySetData(DA, outputs[index++].Param.Name, () => !dimLinePt.IsValid ? default : (Point3d?)dimLinePt);
                }
                else index += 3;
                // After the point outputs, the skip of three keeps Text Override and every later
                // output on its own parameter.
                base.TrySetData(DA, outputs[index++].Param.Name, () => dimension.PlainText);
                // The type is output as the enum value for Diameter or Radius, matching the
                // integers listed in the input description.
                base.TrySetData(DA, outputs[index++].Param.Name, () => dim.IsDiameterDimension ?Rhino.Geometry.AnnotationType.Diameter: Rhino.Geometry.AnnotationType.Radius);
                base.TrySetData(DA, outputs[index++].Param.Name, () => dimension.Style);
                // Settings outputs are null when the dimension has no overrides.
                base.TrySetData(DA, outputs[index++].Param.Name, () => dimension.Overrides?.TextSettings);
                base.TrySetData(DA, outputs[index++].Param.Name, () => dimension.Overrides?.DimensionSettings);
                base.TrySetData(DA, outputs[index++].Param.Name, () => dimension.Overrides?.ArrowSettings);
                base.TrySetData(DA, outputs[index++].Param.Name, () => dimension.Overrides?.UnitsSettings);
                base.TrySetData(DA, outputs[index++].Param.Name, () => dimension.Overrides?.ToleranceSettings);
            }
        }

        /// <summary>
        /// Adds a selection-only preview on top of the base drawing: a dashed circle showing the
        /// measured radius of each output dimension.
        /// </summary>
        public override void DrawViewportWires(IGH_PreviewArgs args)
        {
            base.DrawViewportWires(args);

            if (Attributes.Selected)
            {
                // Takes every item in every branch of the first output, ignoring anything that is
                // not a GH_RadialDimension.
                foreach (var resultData in Params.Output[0].VolatileData.AllData(true).OfType<GH_RadialDimension>())
                {
                    var dim = resultData.Value;
                    if (dim != null)
                    {
                        var pl = dim.Plane;
                        var cp = dim.CenterPoint;
                        // The circle lies on the dimension plane around its origin, with a radius
                        // equal to the 2D distance from CenterPoint to RadiusPoint. It is disposed
                        // after drawing.
                        using (var arc = new ArcCurve(new Circle(pl, cp.DistanceTo(dim.RadiusPoint))))
                        {
                            // Drawn in the locked-object color, with the default curve thickness
                            // scaled by the display DPI.
                            var pen = new DisplayPen
                            {
                                Color = ApplicationSettings.AppearanceSettings.LockedObjectColor,
                                Thickness = args.DefaultCurveThickness * args.Display.DpiScale,
                                PatternBySegment = false,
                                PatternLengthInWorldUnits = false,
                            };
                            // Dash pattern of 15 on and 15 off. Since PatternLengthInWorldUnits is
                            // false, the lengths are not in model units.
                            pen.SetPattern(new float[] { 15, 15 });
                            args.Display.DrawCurve(arc, pen);
                        }
                    }
                }
            }
        }
    }
}
