/*
 * Builds a Grasshopper component that creates or edits a Rhino radial or diameter dimension from
 * an optional existing dimension, a planar curve, two points, a text override and five groups of
 * style settings. SolveInstance reads the inputs in the order of the static input table and merges
 * the settings into one style-override object. It derives the dimension's center from the curve's
 * curvature at the chosen point and wraps the result in a GH_RadialDimension. It then writes the
 * dimension, its type, its three defining points, its text and the merged settings back out in the
 * order of the output table.
 */
using System;
using Grasshopper.Kernel;
using Grasshopper.Kernel.Parameters;
using Grasshopper.Rhinoceros.Annotations;
using Grasshopper.Rhinoceros.Annotations.Params;
using Rhino;
using Rhino.DocObjects;
using Rhino.Geometry;

namespace IOComponents.ModelAttributes
{
    /// <summary>
    /// The component has no instance state: every solve starts from the static parameter tables and
    /// the current inputs.
    /// </summary>
    public class Component_RadialDimension : ZuiComponent
    {
        /// <summary>
        /// Both tables are shared static arrays, so they describe the parameter layout once for
        /// every instance of the component.
        /// </summary>
        protected override ParamDefinition[] Inputs => inputs;
        protected override ParamDefinition[] Outputs => outputs;
        public override GH_Exposure Exposure => GH_Exposure.secondary;
        public override Guid ComponentGuid => new Guid("{eba95904-9ef5-40f8-8590-079055192299}");
        protected override System.Drawing.Bitmap Icon => UIUtility.LoadSVG("RadialDimension");

        /// <summary>
        /// Input order is significant: SolveInstance walks this array with an incrementing index
        /// and reads each entry with a fixed C# type, so reordering or inserting entries here would
        /// pair names with the wrong types there.
        /// </summary>
        private static readonly ParamDefinition[] inputs =
        {
            new ParamDefinition(
                new Param_RadialDimension
                {
                    Name = "Radial Dimension",
                    NickName = "R",
                    Description = "The Rhino radial dimension",
                    Optional = true,
                },
                relevance: ParamRelevance.Binding
            ),
            new ParamDefinition(
                new Param_Integer
                {
                    Name = "Dimension Type",
                    NickName = "Dt",
                    Description = "Dimension type: \r\n" +
                                  $"{AnnotationType.Diameter:D}) Diameter\r\n" +
                                  $"{AnnotationType.Radius:D}) Radius",
                    Optional = true
                },
                relevance: ParamRelevance.Primary
            ),
            new ParamDefinition(
                new Param_Curve
                {
                    Name = "Curve",
                    NickName = "C",
                    Description = "The planar curve to assign the radius dimension.",
                    Optional = true,
                    Hidden = true,
                },
                relevance: ParamRelevance.Primary
            ),
            new ParamDefinition(
                new Param_Point
                {
                    Name = "Curve Point",
                    NickName = "Cp",
                    Description = "The point on the curve to measure the radius/diameter from." +
                                  " If the point does not fall on the curve, the closest point on the curve will be used.",
                    Optional = true,
                    Hidden = true,
                },
                relevance: ParamRelevance.Primary
            ),
            new ParamDefinition(
                new Param_Point
                {
                    Name = "Dimension Location",
                    NickName = "Dl",
                    Description = "The location of the end of the dimension leader.",
                    Optional = true,
                    Hidden = true,
                },
                relevance: ParamRelevance.Primary
            ),
            new ParamDefinition(
                new Param_String
                {
                    Name = "Text Override",
                    NickName = "T",
                    Description = "Dimension text. If left empty the radius/diameter value will be used.",
                    Optional = true
                },
                relevance: ParamRelevance.Secondary
            ),
            new ParamDefinition(
                new Param_AnnotationTextSettings
                {
                    Name = "Text Settings",
                    NickName = "Ts",
                    Description = "Text Settings",
                    Optional = true
                },
                relevance: ParamRelevance.Secondary
            ),
            new ParamDefinition(
                new Param_AnnotationDimensionSettings
                {
                    Name = "Dimension Settings",
                    NickName = "Ds",
                    Description = "Dimension Settings",
                    Optional = true
                },
                relevance: ParamRelevance.Secondary
            ),
            new ParamDefinition(
                new Param_AnnotationArrowSettings
                {
                    Name = "Arrow Settings",
                    NickName = "As",
                    Description = "Arrow Settings",
                    Optional = true
                },
                relevance: ParamRelevance.Secondary
            ),
            new ParamDefinition(
                new Param_AnnotationUnitsSettings
                {
                    Name = "Units Settings",
                    NickName = "Us",
                    Description = "Units Settings",
                    Optional = true
                },
                relevance: ParamRelevance.Secondary
            ),
            new ParamDefinition(
                new Param_AnnotationToleranceSettings
                {
                    Name = "Tolerance Settings",
                    NickName = "Ts",
                    Description = "Tolerance Settings",
                    Optional = true
                },
                relevance: ParamRelevance.Secondary
            ),
        };

        /// <summary>
        /// Outputs differ from inputs in that the curve is replaced by a computed center point;
        /// SolveInstance fills them in this exact order using its own incrementing index.
        /// </summary>
        private static readonly ParamDefinition[] outputs =
        {
            new ParamDefinition(
                new Param_RadialDimension
                {
                    Name = "Radial Dimension",
                    NickName = "R",
                    Description = "The Rhino radial dimension",
                },
                relevance: ParamRelevance.Binding
            ),
            new ParamDefinition(
                new Param_Integer
                {
                    Name = "Dimension Type",
                    NickName = "Dt",
                    Description = "Dimension type: \r\n" +
                                  $"{AnnotationType.Diameter:D}) Diameter\r\n" +
                                  $"{AnnotationType.Radius:D}) Radius",
                },
                relevance: ParamRelevance.Primary
            ),
            new ParamDefinition(
                new Param_Point
                {
                    Name = "Center Point",
                    NickName = "Cp",
                    Description = "The center point of the radius dimension.",
                    Hidden = true,
                },
                relevance: ParamRelevance.Primary
            ),
            new ParamDefinition(
                new Param_Point
                {
                    Name = "Curve Point",
                    NickName = "Cp",
                    Description = "The point on the curve to measure the radius/diameter from." +
                                  " If the point does not fall on the curve, the closest point on the curve will be used.",
                    Hidden = true,
                },
                relevance: ParamRelevance.Primary
            ),
            new ParamDefinition(
                new Param_Point
                {
                    Name = "Dimension Location",
                    NickName = "Dl",
                    Description = "The location of the end of the dimension leader.",
                    Hidden = true,
                },
                relevance: ParamRelevance.Primary
            ),
            new ParamDefinition(
                new Param_String
                {
                    Name = "Text Override",
                    NickName = "T",
                    Description = "Dimension text. If left empty the radius/diameter value will be used.",
                },
                relevance: ParamRelevance.Secondary
            ),
            new ParamDefinition(
                new Param_AnnotationTextSettings
                {
                    Name = "Text Settings",
                    NickName = "Ts",
                    Description = "Text Settings"
                },
                relevance: ParamRelevance.Secondary
            ),
            new ParamDefinition(
                new Param_AnnotationDimensionSettings
                {
                    Name = "Dimension Settings",
                    NickName = "Ds",
                    Description = "Dimension Settings"
                },
                relevance: ParamRelevance.Secondary
            ),
            new ParamDefinition(
                new Param_AnnotationArrowSettings
                {
                    Name = "Arrow Settings",
                    NickName = "As",
                    Description = "Arrow Settings"
                },
                relevance: ParamRelevance.Secondary
            ),
            new ParamDefinition(
                new Param_AnnotationUnitsSettings
                {
                    Name = "Units Settings",
                    NickName = "Us",
                    Description = "Units Settings"
                },
                relevance: ParamRelevance.Secondary
            ),
            new ParamDefinition(
                new Param_AnnotationToleranceSettings
                {
                    Name = "Tolerance Settings",
                    NickName = "Ts",
                    Description = "Tolerance Settings"
                },
                relevance: ParamRelevance.Secondary
            ),
        };

        /// <summary>
        /// Name, nickname and description are all the same string; the component is filed under the
        /// module's component category in the Annotations subcategory.
        /// </summary>
        public Component_RadialDimension() : base(
            "Radial Dimension",
            "Radial Dimension",
            "Radial Dimension",
            ModuleOptions.ComponentsCategory,
            "Annotations")
        {
        }

        /// <summary>
        /// Only the first input is a hard requirement: if it cannot be read the solve stops with no
        /// outputs, while every later read may fail and leave its variable null or empty.
        /// </summary>
        protected override void SolveInstance(IGH_DataAccess DA) {
            var index = 0;
            if (!TryGetData(DA, inputs[index++].Param.Name, out GH_RadialDimension inputDimension)) return;
            TryGetData(DA, inputs[index++].Param.Name, out AnnotationType? dimType);
            TryGetData(DA, inputs[index++].Param.Name, out Curve curve);
            TryGetData(DA, inputs[index++].Param.Name, out Point3d? m_curvePt);
            TryGetData(DA, inputs[index++].Param.Name, out Point3d? m_dimPt);
            TryGetData(DA, inputs[index++].Param.Name, out string m_textOverride);
            TryGetData(DA, inputs[index++].Param.Name, out GH_AnnotationTextSettings m_textSettings);
            TryGetData(DA, inputs[index++].Param.Name, out GH_AnnotationDimensionSettings m_dimSettings);
            TryGetData(DA, inputs[index++].Param.Name, out GH_AnnotationArrowSettings m_arrowSettings);
            TryGetData(DA, inputs[index++].Param.Name, out GH_AnnotationUnitsSettings m_unitsSettings);
            TryGetData(DA, inputs[index++].Param.Name, out GH_AnnotationToleranceSettings m_toleranceSettings);

            // The overrides start from the incoming dimension's own style overrides, or null when
            // none was given, and are passed by reference so each settings group can modify or
            // create them.
            var dimOverrides = inputDimension?.GetOverrides();
            // The five settings groups are applied one after another to the same override object,
            // in the same order as the inputs.
            m_textSettings?.GetDimensionStyle(ref dimOverrides);
            m_dimSettings?.GetDimensionStyle(ref dimOverrides);
            m_arrowSettings?.GetDimensionStyle(ref dimOverrides);
            m_unitsSettings?.GetDimensionStyle(ref dimOverrides);
            m_toleranceSettings?.GetDimensionStyle(ref dimOverrides);

            // A missing type defaults to Radius; any other integer is clamped into the range
            // bounded by Diameter and Radius, so out-of-range values become the nearest of the
            // two.
            var type = dimType ?? AnnotationType.Radius;
            if (type < AnnotationType.Diameter) type = AnnotationType.Diameter;
            else if (type > AnnotationType.Radius) type = AnnotationType.Radius;

            // Straight curves are rejected because they have no finite curvature center; a
            // zero-length curve is rejected too, and both cases end the solve with a warning and
            // no outputs.
            if (curve != null)
            {
                if (curve.IsLinear() || curve.IsPolyline())
                {
                    AddRuntimeMessage(GH_RuntimeMessageLevel.Warning, "Curve must be non-linear.");
                    return;
                }
                else if (curve.GetLength() <= 0.0)
                {
                    AddRuntimeMessage(GH_RuntimeMessageLevel.Warning, "Curve length must be greater than zero.");
                    return;
                }
            }

            // Starts from an empty dimension, which is what gets output when the curve or either
            // point is missing or the closest-point search fails.
            var radialDim = new RadialDimension();
            // The curve point is projected to the curve through ClosestPoint, so an off-curve
            // point still yields a parameter on the curve.
            if (
                curve != null && curve.IsValid
                && m_curvePt.HasValue
                && m_dimPt.HasValue
                && curve.ClosestPoint(m_curvePt.Value, out var curveParam)
            ) {
                var curvePt = curve.PointAt(curveParam);
                // The curvature vector points toward the center of the osculating circle and its
                // length is 1/r, so a near-zero length means the curve is locally almost straight.
                var curvature = curve.CurvatureAt(curveParam);
                var curvatureLength = curvature.Length;
                if (curvatureLength < RhinoMath.SqrtEpsilon)
                {
                    AddRuntimeMessage(GH_RuntimeMessageLevel.Warning, "Curve is almost linear and therefore has no curvature.");
                    return;
                }

                // Adding k/|k|² moves from the curve point by distance r toward the center; for a
                // circle of radius 5, |k| = 0.2 and k/0.04 has length 5, landing exactly on the
                // circle's center.
                var curvatureCenter = curvePt + curvature / (curvatureLength * curvatureLength);

                // A curve that cannot report a plane ends the solve silently, without a warning
                // and without outputs.
                if (!curve.TryGetPlane(out var cPlane)) return;
                // The dimension plane is centered at the curvature center and uses the curve
                // plane's normal, so the dimension lies in the curve's plane.
                var planeAtRadius = new Plane(curvatureCenter, cPlane.Normal);

                radialDim = new RadialDimension(type, planeAtRadius, curvatureCenter, curvePt, m_dimPt.Value);
                // The diameter prefix is added only when no real text override was given; a
                // whitespace-only override also counts as none here.
                if (type == AnnotationType.Diameter && string.IsNullOrWhiteSpace(m_textOverride))
                    radialDim.Prefix = "Ø";
            }

            var m_dimension = new GH_RadialDimension(radialDim);
            // The merged overrides are attached to the new wrapper, so style changes from the
            // settings inputs carry over onto the freshly built dimension.
            m_dimension.SetOverrides(dimOverrides);

            // Without an input dimension this comparison is false, so the mask does not use the
            // viewport color.
            m_dimension.Value.MaskUsesViewportColor = inputDimension?.Value?.MaskColorSource == DimensionStyle.MaskType.BackgroundColor;

            // If the text is not null overwrite the default text
            m_dimension.Value.PlainText = m_textOverride ?? inputDimension?.Value?.PlainUserText;

            // Text wrapping is copied from the input dimension only, after the plain text has been
            // set so the wrap acts on the final text.
            if (inputDimension?.Value?.TextIsWrapped == true)
                m_dimension.Value.WrapText();

            var centerPt = Point3d.Origin;
            var radiusPt = Point3d.Origin;
            var dimLinePt = Point3d.Origin;
            // The points are read back from the finished dimension, so the outputs reflect the
            // geometry actually built rather than the raw input points; the fourth point is
            // discarded.
            m_dimension.Value.Get3dPoints(out centerPt, out radiusPt, out dimLinePt, out _);

            var outputIndex = 0;
            TrySetData(DA, outputs[outputIndex++].Param.Name, () => m_dimension);
            // The type is reported from the built dimension rather than the input, so the default
            // and the clamping show up in this output.
            TrySetData(DA, outputs[outputIndex++].Param.Name, () => m_dimension.Value is null ? default(AnnotationType?) : (m_dimension.Value.IsDiameterDimension ? AnnotationType.Diameter : AnnotationType.Radius));
            TrySetData(DA, outputs[outputIndex++].Param.Name, () => centerPt);
            TrySetData(DA, outputs[outputIndex++].Param.Name, () => radiusPt);
            TrySetData(DA, outputs[outputIndex++].Param.Name, () => dimLinePt);
            TrySetData(DA, outputs[outputIndex++].Param.Name, () => (m_dimension.Value as Dimension)?.PlainUserText);
            // The settings outputs are rebuilt from the merged overrides, so they include both the
            // input dimension's style and any settings supplied on this solve.
            TrySetData(DA, outputs[outputIndex++].Param.Name, () => GH_AnnotationTextSettings.Attributes.From(dimOverrides));
            TrySetData(DA, outputs[outputIndex++].Param.Name, () => GH_AnnotationDimensionSettings.Attributes.From(dimOverrides));
            TrySetData(DA, outputs[outputIndex++].Param.Name, () => GH_AnnotationArrowSettings.Attributes.From(dimOverrides));
            TrySetData(DA, outputs[outputIndex++].Param.Name, () => GH_AnnotationUnitsSettings.Attributes.From(dimOverrides));
            TrySetData(DA, outputs[outputIndex++].Param.Name, () => GH_AnnotationToleranceSettings.Attributes.From(dimOverrides));
        }
    }
}
