/*
 * Builds or edits a Rhino linear dimension from optional geometry, text, style and settings
 * inputs, then breaks the result back out into matching outputs. The two static arrays define the
 * parameters, and SolveInstance reads and writes them by walking each array with an index. An
 * incoming dimension is passed through unchanged unless some other input has a value, in which
 * case a new GH_LinearDimension is built from a duplicate of it. Geometry is recomputed only when
 * a point or base line is supplied, and settings groups replace only the matching groups of the
 * existing overrides.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using Grasshopper.Kernel;
using Grasshopper.Kernel.Parameters;
using Grasshopper.Kernel.Types;
using Grasshopper.Rhinoceros.Annotations;
using Grasshopper.Rhinoceros.Annotations.Params;
using Rhino.Geometry;

namespace IOComponents.Rhinoceros.Annotations
{
    /// <summary>
    /// Inputs and outputs come from the Inputs and Outputs overrides, so the parameter set is fixed
    /// by the two arrays below.
    /// </summary>
    public sealed class Component_LinearDimension : Component_Annotation
    {
        /// <summary>
        /// Input order is significant: SolveInstance reads these by index in this exact order, and
        /// each TryGetData call's out type must match the parameter type at that position.
        /// </summary>
        private static readonly ParamDefinition[] inputs = new ParamDefinition[11]
        {
            new ParamDefinition(new Param_LinearDimension
            {
                Name = "Linear Dimension",
                NickName = "D",
                Description = "The Rhino linear dimension",
                Optional = true
            }, ParamRelevance.Binding),
            new ParamDefinition(new Param_Line
            {
                Name = "Base Line",
                NickName = "L",
                Description = "Dimension base line",
                Optional = true
            }, ParamRelevance.Binding),
            new ParamDefinition(new Param_Point
            {
                Name = "Point A",
                NickName = "A",
                Description = "First dimension point",
                Optional = true
            }, ParamRelevance.Binding),
            new ParamDefinition(new Param_Point
            {
                Name = "Point B",
                NickName = "B",
                Description = "Second dimension point",
                Optional = true
            }, ParamRelevance.Binding),
            new ParamDefinition(new Param_String
            {
                Name = "Text Override",
                NickName = "T",
                Description = "Dimension text. If left empty the length of the dimension will be used.",
                Optional = true
            }, ParamRelevance.Secondary),
            new ParamDefinition(new Param_ModelAnnotationStyle
            {
                Name = "Style",
                NickName = "As",
                Description = "The annotation style.",
                Optional = true
            }, ParamRelevance.Primary),
            new ParamDefinition(new Param_AnnotationTextSettings
            {
                Name = "Text Settings",
                NickName = "Te",
                Description = "Text Settings",
                Optional = true
            }, ParamRelevance.Secondary),
            new ParamDefinition(new Param_AnnotationDimensionSettings
            {
                Name = "Dimension Settings",
                NickName = "Di",
                Description = "Dimension Settings",
                Optional = true
            }, ParamRelevance.Secondary),
            new ParamDefinition(new Param_AnnotationArrowSettings
            {
                Name = "Arrow Settings",
                NickName = "Ar",
                Description = "Arrow Settings",
                Optional = true
            }, ParamRelevance.Secondary),
            new ParamDefinition(new Param_AnnotationUnitsSettings
            {
                Name = "Units Settings",
                NickName = "Un",
                Description = "Units Settings",
                Optional = true
            }, ParamRelevance.Secondary),
            new ParamDefinition(new Param_AnnotationToleranceSettings
            {
                Name = "Tolerance Settings",
                NickName = "To",
                Description = "Tolerance Settings",
                Optional = true
            }, ParamRelevance.Secondary)
        };
        /// <summary>
        /// Mirrors the inputs one for one so a dimension can be deconstructed and fed back in.
        /// SolveInstance writes these by index, so entries must stay in this order. The geometry
        /// outputs are Hidden, which keeps their preview off by default.
        /// </summary>
        private static readonly ParamDefinition[] outputs = new ParamDefinition[11]
        {
            new ParamDefinition(new Param_LinearDimension
            {
                Name = "Linear Dimension",
                NickName = "D",
                Description = "The Rhino linear dimension"
            }, ParamRelevance.Binding),
            new ParamDefinition(new Param_Line
            {
                Name = "Base Line",
                NickName = "L",
                Description = "Dimension base line",
                Hidden = true
            }, ParamRelevance.Binding),
            new ParamDefinition(new Param_Point
            {
                Name = "Point A",
                NickName = "A",
                Description = "First dimension point",
                Hidden = true
            }, ParamRelevance.Binding),
            new ParamDefinition(new Param_Point
            {
                Name = "Point B",
                NickName = "B",
                Description = "Second dimension point",
                Hidden = true
            }, ParamRelevance.Binding),
            new ParamDefinition(new Param_String
            {
                Name = "Text Override",
                NickName = "T",
                Description = "Dimension text. If left empty the length of the dimension will be used."
            }, ParamRelevance.Secondary),
            new ParamDefinition(new Param_ModelAnnotationStyle
            {
                Name = "Style",
                NickName = "As",
                Description = "The annotation style."
            }, ParamRelevance.Primary),
            new ParamDefinition(new Param_AnnotationTextSettings
            {
                Name = "Text Settings",
                NickName = "Te",
                Description = "Text Settings"
            }, ParamRelevance.Secondary),
            new ParamDefinition(new Param_AnnotationDimensionSettings
            {
                Name = "Dimension Settings",
                NickName = "Di",
                Description = "Dimension Settings"
            }, ParamRelevance.Secondary),
            new ParamDefinition(new Param_AnnotationArrowSettings
            {
                Name = "Arrow Settings",
                NickName = "Ar",
                Description = "Arrow Settings"
            }, ParamRelevance.Secondary),
            new ParamDefinition(new Param_AnnotationUnitsSettings
            {
                Name = "Units Settings",
                NickName = "Un",
                Description = "Units Settings"
            }, ParamRelevance.Secondary),
            new ParamDefinition(new Param_AnnotationToleranceSettings
            {
                Name = "Tolerance Settings",
                NickName = "To",
                Description = "Tolerance Settings"
            }, ParamRelevance.Secondary)
        };
        /// <summary>
        /// Places the component in the primary group, with the obscure flag also set.
        /// </summary>
        public override GH_Exposure Exposure => GH_Exposure.primary | GH_Exposure.obscure;
        /// <summary>
        /// Grasshopper uses this id to find the component when loading saved definitions, so
        /// changing it breaks existing files that use it.
        /// </summary>
        public override Guid ComponentGuid => new Guid("{e3d2df3d-8ef3-4b2d-8b05-ce68656aaa3a}");
        protected override System.Drawing.Bitmap Icon => BitmapExtension.LoadSVG("LinearDimension");
        public Component_LinearDimension()
            : base("Linear Dimension", "DimLinear", "Linear Dimension", new string[2]
            {
                ModuleOptions.ComponentsCategory,
                "Annotations"
            })
        {
        }

        /// <summary>
        /// Hands the static arrays to the base class, which builds the component's parameters from
        /// them.
        /// </summary>
        protected override ParamDefinition[] Inputs => inputs;
        protected override ParamDefinition[] Outputs => outputs;
        /// <summary>
        /// Returns true when every point lies within tol of one best-fit line, and false when no
        /// line can be fitted.
        /// </summary>
        private static bool IsLinear(IEnumerable<Point3d> points, double tol)
        {
            if (!Line.TryFitLineToPoints(points, out var line))
            {
                return false;
            }
            // The distance is measured to the infinite fitted line, not the segment, because of
            // the false argument. The Polyline only serves as the point sequence to test.
            return new Polyline(points).All((Point3d x) => line.DistanceTo(x, false) <= tol);
        }

        protected override void SolveInstance(IGH_DataAccess DA)
        {
            // Shared counter that walks the inputs array in step with the reads below.
            int inputIndex = 0;
            // The inputs are read in the same order as the inputs array, with inputIndex stepping through
            // it, so reordering that array also reorders these reads. The first failed read
            // short-circuits the chain and the method returns without setting any output.
            if (!TryGetData(DA, inputs[inputIndex++].Param.Name, out GH_LinearDimension dimension) || !TryGetData(DA, inputs[inputIndex++].Param.Name, out Line? line) || !TryGetData(DA, inputs[inputIndex++].Param.Name, out Point3d? point) || !TryGetData(DA, inputs[inputIndex++].Param.Name, out Point3d? point2) || !TryGetData(DA, inputs[inputIndex++].Param.Name, out string text) || !TryGetData(DA, inputs[inputIndex++].Param.Name, out ModelAnnotationStyle source) || !TryGetData(DA, inputs[inputIndex++].Param.Name, out AnnotationTextSettings annotationTextSettings) || !TryGetData(DA, inputs[inputIndex++].Param.Name, out AnnotationDimensionSettings annotationDimensionSettings) || !TryGetData(DA, inputs[inputIndex++].Param.Name, out AnnotationArrowSettings annotationArrowSettings) || !TryGetData(DA, inputs[inputIndex++].Param.Name, out AnnotationUnitsSettings annotationUnitsSettings) || !TryGetData(DA, inputs[inputIndex++].Param.Name, out AnnotationToleranceSettings annotationToleranceSettings))
            {
                return;
            }
            // The existing dimension is left out of this check. When only it is supplied, or
            // nothing is, the rebuild is skipped and the dimension, possibly null, falls through
            // to the output stage.
            if (ZuiComponent.AnyHasValue(line, point, point2, text, source, annotationTextSettings, annotationDimensionSettings, annotationArrowSettings, annotationUnitsSettings, annotationToleranceSettings))
            {
                // Edits a shallow duplicate instead of the incoming Value. A new LinearDimension
                // is used when no dimension is given or its value isn't a LinearDimension.
                LinearDimension linearDimension = (dimension?.Value?.DuplicateShallow() as LinearDimension) ?? new LinearDimension();
                // Placement is recomputed only when some geometry input is present; otherwise the
                // duplicate keeps its existing plane and locations.
                if (point.HasValue || point2.HasValue || line.HasValue)
                {
                    // Each point falls back to the matching base line end and then to the origin.
                    // For example, with only A=(3,4,0) given, B becomes the origin and the base
                    // line runs from A to the origin.
                    Point3d pointA = point ?? line?.From ?? Point3d.Origin;
                    Point3d pointB = point2 ?? line?.To ?? Point3d.Origin;
                    // With no base line, the line from A to B is used, so the dimension line then
                    // passes through A.
                    Line baseLine = line ?? new Line(pointA, pointB);
                    Vector3d v = Vector3d.Zero;
                    Vector3d v2 = Vector3d.Zero;
                    // When the base line ends and both points are collinear, no plane can be
                    // fitted from them, so a perpendicular is built from the line direction alone.
                    if (IsLinear(new Point3d[4]
                    {
                        baseLine.From,
                        baseLine.To,
                        pointA,
                        pointB
                    }, 1.4901161193847656E-08))
                    {
                        v = baseLine.Direction;
                        // A base line of near-zero length gives no direction to measure along, so
                        // the method returns without setting any output.
                        if (v.Length < Rhino.RhinoMath.ZeroTolerance)
                        {
                            return;
                        }
                        // Supplies the second plane axis, since the collinear points give no other
                        // direction.
                        v2 = GH_AnnotationBase.PerpVector(v, 1E-09);
                    }
                    else if (Plane.FitPlaneToPoints(new Point3d[4]
                    {
                        baseLine.From,
                        baseLine.To,
                        pointA,
                        pointB
                    }, out var plane) != PlaneFitResult.Failure)
                    {
                        v = baseLine.Direction;
                        if (v.Length < Rhino.RhinoMath.ZeroTolerance)
                        {
                            // Same zero-length guard as the collinear branch: the method returns
                            // without setting any output.
                            return;
                        }
                        v2 = Vector3d.CrossProduct(plane.ZAxis, v);
                    }
                    else
                    {
                        // No line and no plane could be fitted, so the method returns without
                        // setting any output.
                        return;
                    }
                    if (baseLine.Length > 0.0)
                    {
                        // The dimension plane has its origin at the base line start and its X axis
                        // along the base line, so 2D locations are measured relative to that line.
                        Plane plane2 = new Plane(baseLine.From, baseLine.Direction, v2);
                        // Projects each point into plane coordinates. In the example above, A maps
                        // to (0,-5) and B to (10,-5).
                        plane2.ClosestParameter(pointA, out var s, out var t);
                        plane2.ClosestParameter(pointB, out var s2, out var t2);
                        // The plane origin projects to (0,0), so the dimension line is placed
                        // through the base line start.
                        plane2.ClosestParameter(baseLine.From, out var s3, out var t3);
                        Point2d extensionLine1End = new Point2d(s, t);
                        Point2d extensionLine2End = new Point2d(s2, t2);
                        Point2d pointOnDimensionLine = new Point2d(s3, t3);
                        linearDimension.Plane = plane2;
                        linearDimension.SetLocations(extensionLine1End, extensionLine2End, pointOnDimensionLine);
                    }
                }
                // Starts from the incoming dimension's overrides, if any, so settings groups that
                // aren't supplied are kept.
                ModelAnnotationStyle modelAnnotationStyle = ((GH_AnnotationBase)dimension)?.Overrides;
                if (ZuiComponent.AnyHasValue(annotationTextSettings, annotationDimensionSettings, annotationArrowSettings, annotationUnitsSettings, annotationToleranceSettings))
                {
                    // Converts to editable attributes, or starts from defaults when there are no
                    // overrides. Only the groups supplied below replace existing ones.
                    ModelAnnotationStyle.Attributes attributes = modelAnnotationStyle?.ToAttributes() ?? new ModelAnnotationStyle.Attributes();
                    if ((object)annotationTextSettings != null)
                    {
                        attributes.TextSettings = annotationTextSettings;
                    }
                    if ((object)annotationDimensionSettings != null)
                    {
                        attributes.DimensionSettings = annotationDimensionSettings;
                    }
                    if ((object)annotationArrowSettings != null)
                    {
                        attributes.ArrowSettings = annotationArrowSettings;
                    }
                    if ((object)annotationUnitsSettings != null)
                    {
                        attributes.UnitsSettings = annotationUnitsSettings;
                    }
                    if ((object)annotationToleranceSettings != null)
                    {
                        attributes.ToleranceSettings = annotationToleranceSettings;
                    }
                    // Converts the merged attributes back into a style used as the new overrides.
                    modelAnnotationStyle = (ModelAnnotationStyle)attributes;
                }
                // The Style input wins over the incoming dimension's style. With neither, the
                // style argument is null.
                dimension = new GH_LinearDimension(linearDimension, source ?? ((GH_AnnotationBase)dimension)?.Style);
                if ((object)modelAnnotationStyle != null)
                {
                    // Overrides are assigned only when some exist, so a dimension without
                    // overrides keeps none.
                    dimension.Overrides = modelAnnotationStyle;
                }
                // Any non-null text, including an empty string, replaces the plain text.
                if (text != null)
                {
                    dimension.PlainText = text;
                }
                // Wraps the text again on dimensions flagged as wrapped, after text and overrides
                // have been applied.
                if (dimension?.Value?.TextIsWrapped == true)
                {
                    dimension.Value.WrapText();
                }
            }
            // Reached both after a rebuild and on pass-through. With no dimension at all, no
            // output is set.
            if ((object)dimension != null)
            {
                Point3d ext1End = Point3d.Origin;
                Point3d ext2End = Point3d.Origin;
                Point3d arrow1End = Point3d.Origin;
                Point3d arrow2End = Point3d.Origin;
                Point3d dimLinePoint = Point3d.Origin;
                Point3d textPoint = Point3d.Origin;
                // Reads the current 3D locations from the final dimension value, so the outputs
                // reflect any geometry change made above.
                dimension.Value.Get3dPoints(out ext1End, out ext2End, out arrow1End, out arrow2End, out dimLinePoint, out textPoint);
                int outputIndex = 0;
                // The outputs are written in the order of the outputs array, with outputIndex stepping
                // through it, so the two must stay aligned.
                TrySetData(DA, outputs[outputIndex++].Param.Name, () => dimension);
                // The Base Line output is the dimension line between the two arrow tips, not the
                // line that was input. The Point outputs are the extension line ends.
                TrySetData(DA, outputs[outputIndex++].Param.Name, () => new Line(arrow1End, arrow2End));
                TrySetData(DA, outputs[outputIndex++].Param.Name, () => ext1End);
                TrySetData(DA, outputs[outputIndex++].Param.Name, () => ext2End);
                TrySetData(DA, outputs[outputIndex++].Param.Name, () => dimension.PlainText);
                TrySetData(DA, outputs[outputIndex++].Param.Name, () => dimension.Style);
                // Each settings output reads from the overrides and is null when the dimension has
                // none.
                TrySetData(DA, outputs[outputIndex++].Param.Name, () => dimension.Overrides?.TextSettings);
                TrySetData(DA, outputs[outputIndex++].Param.Name, () => dimension.Overrides?.DimensionSettings);
                TrySetData(DA, outputs[outputIndex++].Param.Name, () => dimension.Overrides?.ArrowSettings);
                TrySetData(DA, outputs[outputIndex++].Param.Name, () => dimension.Overrides?.UnitsSettings);
                TrySetData(DA, outputs[outputIndex++].Param.Name, () => dimension.Overrides?.ToleranceSettings);
            }
        }
    }
}
