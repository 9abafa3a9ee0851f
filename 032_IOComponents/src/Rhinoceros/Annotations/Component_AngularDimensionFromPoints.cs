/*
 * Builds or edits an angular dimension from a center point, two direction points and an optional
 * location point, plus text, style and per-section settings overrides. SolveInstance reads the
 * twelve inputs in the order of the static inputs array and stops as soon as any read fails. If
 * any input besides the dimension has a value, it works on a copy of the incoming dimension or on
 * a placeholder, fills in missing points, derives a plane and applies the points, then merges
 * overrides, style and text. The result is then unpacked into twelve outputs in the order of the
 * outputs array.
 */
using Grasshopper.Kernel;
using Grasshopper.Kernel.Parameters;
using Grasshopper.Kernel.Types;
using Grasshopper.Rhinoceros.Annotations;
using Grasshopper.Rhinoceros.Annotations.Params;
using Rhino;
using Rhino.Geometry;
using System;

namespace IOComponents.Rhinoceros.Annotations
{
    public sealed class Component_AngularDimensionFromPoints : Component_Annotation
    {
        public override GH_Exposure Exposure => GH_Exposure.primary | GH_Exposure.obscure;

        public override Guid ComponentGuid => new Guid("{20a1c36b-4ee3-449f-a910-ef50b4adddf7}");
        protected override System.Drawing.Bitmap Icon => BitmapExtension.LoadSVG("AngleDimensionFromPoints");

        public Component_AngularDimensionFromPoints()
        : base("Angle Dimension (Points)", "DimAngle-P", "Angle Dimension", ModuleOptions.ComponentsCategory, "Annotations")
        { }

        /// <summary>
        /// Both properties return the static arrays shared by every instance; SolveInstance reads
        /// and writes them by position, so reordering entries changes which value each typed read
        /// receives.
        /// </summary>
        protected override ParamDefinition[] Inputs => inputs;
        protected override ParamDefinition[] Outputs => outputs;
        protected override void SolveInstance(IGH_DataAccess DA)
        {
            // Advances by one per read, so each out type below must match the parameter type at
            // that position in inputs.
            int parameterIndex = 0;

            // A failed read returns before any output is set, leaving the component with no
            // results for this solve.
            if (!TryGetData(DA, inputs[parameterIndex++].Param.Name, out GH_AngularDimension dimension))
            {
                return;
            }

            if (!TryGetData(DA, inputs[parameterIndex++].Param.Name, out Point3d? center))
            {
                return;
            }

            if (!TryGetData(DA, inputs[parameterIndex++].Param.Name, out Point3d? pointA))
            {
                return;
            }

            if (!TryGetData(DA, inputs[parameterIndex++].Param.Name, out Point3d? pointB))
            {
                return;
            }
            if (!TryGetData(DA, inputs[parameterIndex++].Param.Name, out Point3d? locationPoint))
            {
                return;
            }

            if (!TryGetData(DA, inputs[parameterIndex++].Param.Name, out string text))
            {
                return;
            }

            if (!TryGetData(DA, inputs[parameterIndex++].Param.Name, out ModelAnnotationStyle style))
            {
                return;
            }

            if (!TryGetData(DA, inputs[parameterIndex++].Param.Name, out AnnotationTextSettings textSettings))
            {
                return;
            }

            if (!TryGetData(DA, inputs[parameterIndex++].Param.Name, out AnnotationDimensionSettings dimensionSettings))
            {
                return;
            }

            if (!TryGetData(DA, inputs[parameterIndex++].Param.Name, out AnnotationArrowSettings arrowSettings))
            {
                return;
            }

            if (!TryGetData(DA, inputs[parameterIndex++].Param.Name, out AnnotationUnitsSettings unitsSettings))
            {
                return;
            }

            if (!TryGetData(DA, inputs[parameterIndex++].Param.Name, out AnnotationToleranceSettings toleranceSettings))
            {
                return;
            }

            // The dimension input is left out here: when only a dimension arrives it passes
            // straight to the outputs unchanged, and when nothing arrives dimension stays null and
            // no output is written.
            if (AnyHasValue(center, pointA, pointB, locationPoint, text, style, textSettings, dimensionSettings, arrowSettings, unitsSettings, toleranceSettings))
            {
                // Editing a duplicate keeps the incoming dimension untouched.
                var dim = dimension?.Value?.Duplicate() as AngularDimension;
                if (dim is null)
                {
                    // Without an incoming dimension, a near-degenerate arc on world XY serves only
                    // as a container; AdjustFromPoints below replaces its geometry.
                    dim = new AngularDimension(new Arc(new Circle(Plane.WorldXY, double.Epsilon), 1e-4), 0.0);
                    dim.DimlinePoint = Point2d.Origin;
                }

                if (center is null)
                {
                    // CenterPoint is in the dimension's plane coordinates, so PointAt maps it back
                    // to world space; for the placeholder this gives the world origin.
                    center = dim.Plane.PointAt(dim.CenterPoint.X, dim.CenterPoint.Y);
                }

                if (pointA is null)
                {
                    // With an incoming dimension a missing A comes from its first arrow point;
                    // without one it copies B, else the center. For example, center (0,0,0) and B
                    // (5,0,0) alone give A = (5,0,0).
                    pointA = dimension?.Value != null ? dim.Plane.PointAt(dim.ArrowPoint1.X, dim.ArrowPoint1.Y) : (pointB ?? center ?? dim.Plane.PointAt(1, 0));
                }
                if (pointB is null)
                {
                    // Mirrors the rule for A, so after these steps center, A and B all have
                    // values.
                    pointB = dimension?.Value != null ? dim.Plane.PointAt(dim.ArrowPoint2.X, dim.ArrowPoint2.Y) : (pointA ?? center ?? dim.Plane.PointAt(1, 0));
                }

                {
                    // The plane is invalid when the three points are collinear or coincident,
                    // which the branches below handle.
                    var plane = Plane.CreateFromPoints(center.Value, pointA.Value, pointB.Value);
                    if (plane.IsValid)
                    {
                        // A nearly horizontal normal means a vertical plane; flipping the Y axis
                        // flips the normal so its Y component is non-negative.
                        if (Math.Abs(plane.Normal.Z) < RhinoMath.ZeroTolerance)
                        {
                            plane = new Plane(plane.Origin, plane.XAxis, plane.Normal.Y < 0 ? -plane.YAxis : plane.YAxis);
                        }
                        else if (plane.Normal.Z < 0)
                        {
                            // Otherwise the Y axis is flipped whenever needed so the normal points
                            // toward +Z.
                            plane = new Plane(plane.Origin, plane.XAxis, -plane.YAxis);
                        }
                    }
                    else if (!(pointA.Value - center.Value).IsTiny())
                    {
                        // Collinear case: the X axis runs from center toward A, and the Y axis
                        // comes from PerpVector applied to that direction.
                        plane = new Plane(center.Value, pointA.Value - center.Value, Grasshopper.Kernel.Types.GH_AnnotationBase.PerpVector(pointA.Value - center.Value, 1e-9));
                    }
                    else if (!(pointB.Value - center.Value).IsTiny())
                    {
                        // Used only when A coincides with center but B does not, so the X axis
                        // runs toward B.
                        plane = new Plane(center.Value, pointB.Value - center.Value, Grasshopper.Kernel.Types.GH_AnnotationBase.PerpVector(pointB.Value - center.Value, 1e-9));
                    }
                    else
                    {
                        // All three points coincide; a world-aligned plane at the center is used
                        // and also assigned to the dimension.
                        plane = new Plane(center.Value, Vector3d.XAxis, Vector3d.YAxis);
                        dim.Plane = plane;
                    }

                    if (locationPoint is null)
                    {
                        // The larger of the two distances is used, e.g. A at 2 and B at 3 from the
                        // center give a radius of 3.
                        double radius = Math.Max(pointA.Value.DistanceTo(center.Value), pointB.Value.DistanceTo(center.Value));
                        plane.ClosestParameter(pointA.Value, out double x1, out double y1);
                        plane.ClosestParameter(pointB.Value, out double x2, out double y2);
                        // Atan2 of the plane coordinates gives each point's angle in the range -π
                        // to π measured from the plane's X axis.
                        var intervalAngle = new Interval(Math.Atan2(y1, x1), Math.Atan2(y2, x2));
                        // Adding 2π when B's angle is smaller keeps the interval running
                        // counterclockwise from A to B; A at 2.356 and B at -2.356 become 2.356 to
                        // 3.927, so the midpoint lies at π.
                        intervalAngle = new Interval(intervalAngle.T0, intervalAngle.T1 < intervalAngle.T0 ? Math.PI * 2.0 + intervalAngle.T1 : intervalAngle.T1);
                        var arc = new Arc(new Circle(plane, radius), intervalAngle);
                        locationPoint = arc.MidPoint;
                    }

                    // dim.Plane is the fallback when the plane derived above is invalid.
                    dim.AdjustFromPoints(plane.IsValid ? plane : dim.Plane, center.Value, pointA.Value, pointB.Value, locationPoint.Value);
                }

                // Starts from the incoming dimension's overrides so sections without a new input
                // keep their existing values.
                var overrides = dimension?.Overrides;
                if (AnyHasValue(textSettings, dimensionSettings, arrowSettings, unitsSettings, toleranceSettings))
                {
                    // Each non-null settings input replaces only its own section of these
                    // attributes; the other sections stay as they were.
                    var attributes = overrides?.ToAttributes() ?? new ModelAnnotationStyle.Attributes();
                    if (textSettings != null)
                    {
                        attributes.TextSettings = textSettings;
                    }
                    if (dimensionSettings != null)
                    {
                        attributes.DimensionSettings = dimensionSettings;
                    }
                    if (arrowSettings != null)
                    {
                        attributes.ArrowSettings = arrowSettings;
                    }
                    if (unitsSettings != null)
                    {
                        attributes.UnitsSettings = unitsSettings;
                    }
                    if (toleranceSettings != null)
                    {
                        attributes.ToleranceSettings = toleranceSettings;
                    }
                    overrides = attributes;
                }

                // A Style input takes precedence over the incoming dimension's style; overrides
                // are applied after construction.
                dimension = new GH_AngularDimension(dim, style ?? dimension?.Style);
                if (overrides != null)
                {
                    dimension.Overrides = overrides;
                }

                // Text is set only when supplied, so a null input keeps whatever text the
                // dimension already has.
                if (text != null)
                {
                    dimension.PlainText = text;
                }

                // After the text changes, wrapping is redone for dimensions that already had
                // wrapped text.
                if (dimension?.Value?.TextIsWrapped == true)
                {
                    dimension.Value.WrapText();
                }
            }

            if (dimension != null)
            {
                // Reset so outputs are written in the order of the outputs array; each value is
                // passed as a delegate rather than computed here.
                parameterIndex = 0;
                TrySetData(DA, outputs[parameterIndex++].Param.Name, () => dimension);
                TrySetData(DA, outputs[parameterIndex++].Param.Name, () => dimension.Arc.Center);
                TrySetData(DA, outputs[parameterIndex++].Param.Name, () => dimension.Line1.From);
                TrySetData(DA, outputs[parameterIndex++].Param.Name, () => dimension.Line2.From);
                TrySetData(DA, outputs[parameterIndex++].Param.Name, () => dimension.DimlinePoint);
                TrySetData(DA, outputs[parameterIndex++].Param.Name, () => dimension.PlainText);
                TrySetData(DA, outputs[parameterIndex++].Param.Name, () => dimension.Style);
                TrySetData(DA, outputs[parameterIndex++].Param.Name, () => dimension.Overrides?.TextSettings);
                TrySetData(DA, outputs[parameterIndex++].Param.Name, () => dimension.Overrides?.DimensionSettings);
                TrySetData(DA, outputs[parameterIndex++].Param.Name, () => dimension.Overrides?.ArrowSettings);
                TrySetData(DA, outputs[parameterIndex++].Param.Name, () => dimension.Overrides?.UnitsSettings);
                TrySetData(DA, outputs[parameterIndex++].Param.Name, () => dimension.Overrides?.ToleranceSettings);
            }
        }

        #region static
        /// <summary>
        /// Runs once for the type, so every component instance shares the same definitions; all
        /// inputs are optional and the point outputs are hidden.
        /// </summary>
        static Component_AngularDimensionFromPoints()
        {
            inputs = new ParamDefinition[]
            {
                new ParamDefinition(new Param_AngularDimension { Name = "Angle Dimension", NickName = "D", Description = "The Rhino anglular dimension", Optional = true }, ParamRelevance.Binding),
                new ParamDefinition(new Param_Point { Name = "Center", NickName = "C", Description = "Angle center point", Optional = true }, ParamRelevance.Binding),
                new ParamDefinition(new Param_Point { Name = "Point A", NickName = "A", Description = "End of the first angle direction", Optional = true }, ParamRelevance.Binding),
                new ParamDefinition(new Param_Point { Name = "Point B", NickName = "B", Description = "End of the second angle direction", Optional = true }, ParamRelevance.Binding),
                new ParamDefinition(new Param_Point { Name = "Dimension Location", NickName = "L", Description = "A point on the dimension line.", Optional = true }, ParamRelevance.Binding),
                new ParamDefinition(new Param_String { Name = "Text Override", NickName = "T", Description = "Dimension text. If left empty the length of the dimension will be used.", Optional = true }, ParamRelevance.Secondary),
                new ParamDefinition(new Param_ModelAnnotationStyle { Name = "Style", NickName = "As", Description = "The annotation style.", Optional = true }, ParamRelevance.Primary),
                new ParamDefinition(new Param_AnnotationTextSettings { Name = "Text Settings", NickName = "Te", Description = "Text Settings", Optional = true }, ParamRelevance.Secondary),
                new ParamDefinition(new Param_AnnotationDimensionSettings { Name = "Dimension Settings", NickName = "Di", Description = "Dimension Settings", Optional = true }, ParamRelevance.Secondary),
                new ParamDefinition(new Param_AnnotationArrowSettings { Name = "Arrow Settings", NickName = "Ar", Description = "Arrow Settings", Optional = true }, ParamRelevance.Secondary),
                new ParamDefinition(new Param_AnnotationUnitsSettings { Name = "Units Settings", NickName = "Un", Description = "Units Settings", Optional = true }, ParamRelevance.Secondary),
                new ParamDefinition(new Param_AnnotationToleranceSettings { Name = "Tolerance Settings", NickName = "To", Description = "Tolerance Settings", Optional = true }, ParamRelevance.Secondary)
            };
            // Outputs use the same names, types and order as inputs, matching the order
            // SolveInstance writes them.
            outputs = new ParamDefinition[]
            {
                new ParamDefinition(new Param_AngularDimension { Name = "Angle Dimension", NickName = "D", Description = "The Rhino anglular dimension" }, ParamRelevance.Binding),
                new ParamDefinition(new Param_Point { Name = "Center", NickName = "C", Description = "Angle center point", Hidden = true }, ParamRelevance.Binding),
                new ParamDefinition(new Param_Point { Name = "Point A", NickName = "A", Description = "End of the first angle direction", Hidden = true }, ParamRelevance.Binding),
                new ParamDefinition(new Param_Point { Name = "Point B", NickName = "B", Description = "End of the second angle direction", Hidden = true }, ParamRelevance.Binding),
                new ParamDefinition(new Param_Point { Name = "Dimension Location", NickName = "L", Description = "A point on the dimension line.", Hidden = true }, ParamRelevance.Binding),
                new ParamDefinition(new Param_String { Name = "Text Override", NickName = "T", Description = "Dimension text. If left empty the length of the dimension will be used." }, ParamRelevance.Secondary),
                new ParamDefinition(new Param_ModelAnnotationStyle { Name = "Style", NickName = "As", Description = "The annotation style." }, ParamRelevance.Primary),
                new ParamDefinition(new Param_AnnotationTextSettings { Name = "Text Settings", NickName = "Te", Description = "Text Settings" }, ParamRelevance.Secondary),
                new ParamDefinition(new Param_AnnotationDimensionSettings { Name = "Dimension Settings", NickName = "Di", Description = "Dimension Settings" }, ParamRelevance.Secondary),
                new ParamDefinition(new Param_AnnotationArrowSettings { Name = "Arrow Settings", NickName = "Ar", Description = "Arrow Settings" }, ParamRelevance.Secondary),
                new ParamDefinition(new Param_AnnotationUnitsSettings { Name = "Units Settings", NickName = "Un", Description = "Units Settings" }, ParamRelevance.Secondary),
                new ParamDefinition(new Param_AnnotationToleranceSettings { Name = "Tolerance Settings", NickName = "To", Description = "Tolerance Settings" }, ParamRelevance.Secondary)
            };
        }

        /// <summary>
        /// Assigned only in the static constructor and read-only afterwards.
        /// </summary>
        private static readonly ParamDefinition[] inputs;
        private static readonly ParamDefinition[] outputs;
        #endregion
    }
}
