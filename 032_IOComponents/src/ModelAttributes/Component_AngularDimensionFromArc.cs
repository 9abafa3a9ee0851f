/*
 * Builds a Rhino angular dimension from an optional existing dimension, an optional guide arc and
 * a radial offset, then applies any supplied text, dimension, arrow, units and tolerance settings
 * to the dimension's style overrides. SolveInstance reads the inputs in the order of the static
 * inputs array. When no dimension is given it falls back to a quarter-circle dimension on the
 * world XY plane, and when no guide arc is given it derives one from the dimension. The guide arc
 * fixes where the angle is measured, while a copy enlarged by the offset places the arrows and
 * dimension line. Every input is echoed as an output, with the settings outputs rebuilt from the
 * combined overrides.
 */
using System;
using System.Drawing;
using System.Linq;

using Grasshopper;
using Grasshopper.Kernel;
using Grasshopper.Kernel.Data;
using Grasshopper.Kernel.Types;
using Grasshopper.Kernel.Parameters;

using Rhino.Geometry;
using Rhino.DocObjects;
using Rhino.Collections;

using GhGeoms = Grasshopper.Kernel.Geometry;

using Grasshopper.Rhinoceros.Annotations;
using Grasshopper.Rhinoceros.Annotations.Params;

namespace IOComponents.ModelAttributes
{
    public class Component_AngularDimensionFromArc : ZuiComponent
    {
        #region Props
        public override GH_Exposure Exposure { get { return GH_Exposure.primary; } }
        /// <summary>
        /// Grasshopper identifies this component in saved definitions by this GUID, so it has to
        /// stay fixed for existing files to load it.
        /// </summary>
        public override Guid ComponentGuid => new Guid("{14a26cd3-abe2-4651-b1f9-0b9177bcc220}");

        /// <summary>
        /// SolveInstance takes each parameter name from this array by a running index, so the nine
        /// entries must keep the same order as the nine TryGetData calls; reordering them would
        /// bind a name to the wrong variable.
        /// </summary>
        private static readonly ParamDefinition[] inputs =
        {
            new ParamDefinition(
                new Param_AngularDimension
                    {
                        Name = "Angle Dimension",
                        NickName = "A",
                        Description = "The Rhino anglular dimension",
                        Optional = true
                    },
                ParamRelevance.Binding
            ),
            new ParamDefinition(
                new Param_Arc
                    {
                        Name = "Arc",
                        NickName = "Ar",
                        Description = "Arc guide",
                        Optional = true,
                        Hidden = true
                    },
                ParamRelevance.Binding
            ),
            new ParamDefinition(
                new Param_Number
                    {
                        Name = "Offset",
                        NickName = "O",
                        Description = "Dimension offset",
                        Optional = true
                    },
                ParamRelevance.Binding
            ),
            new ParamDefinition(
                new Param_String
                    {
                        Name = "Text Override",
                        NickName = "T",
                        Description = "Dimension text. If left empty the length of the dimension will be used.",
                        Optional = true
                    },
                ParamRelevance.Secondary
            ),
            new ParamDefinition(
                new Param_AnnotationTextSettings
                    {
                        Name = "Text Settings",
                        NickName = "Ts",
                        Description = "Text Settings",
                        Optional = true
                    },
                ParamRelevance.Secondary
            ),
            new ParamDefinition(
                new Param_AnnotationDimensionSettings
                    {
                        Name = "Dimension Settings",
                        NickName = "Ds",
                        Description = "Dimension Settings",
                        Optional = true
                    },
                ParamRelevance.Secondary
            ),
            new ParamDefinition(
                new Param_AnnotationArrowSettings
                    {
                        Name = "Arrow Settings",
                        NickName = "As",
                        Description = "Arrow Settings",
                        Optional = true
                    },
                ParamRelevance.Secondary
            ),
            new ParamDefinition(
                new Param_AnnotationUnitsSettings
                    {
                        Name = "Units Settings",
                        NickName = "Us",
                        Description = "Units Settings",
                        Optional = true
                    },
                ParamRelevance.Secondary
            ),
            new ParamDefinition(
                new Param_AnnotationToleranceSettings
                    {
                        Name = "Tolerance Settings",
                        NickName = "Ts",
                        Description = "Tolerance Settings",
                        Optional = true
                    },
                ParamRelevance.Secondary
            ),
        };
        /// <summary>
        /// Mirrors the inputs one for one, and the TrySetData calls at the end of SolveInstance
        /// walk it by index in the same order, so the array and those calls have to change
        /// together.
        /// </summary>
        private static readonly ParamDefinition[] outputs =
        {
            new ParamDefinition(
                new Param_AngularDimension
                    {
                        Name = "Angle Dimension",
                        NickName = "A",
                        Description = "The Rhino anglular dimension"
                    },
                ParamRelevance.Binding
            ),
            new ParamDefinition(
                new Param_Arc
                    {
                        Name = "Arc",
                        NickName = "Ar",
                        Description = "Arc guide",
                        Hidden = true
                    },
                ParamRelevance.Binding
            ),
            new ParamDefinition(
                new Param_Number
                    {
                        Name = "Offset",
                        NickName = "O",
                        Description = "Dimension offset"
                    },
                ParamRelevance.Binding
            ),
            new ParamDefinition(
                new Param_String
                    {
                        Name = "Text Override",
                        NickName = "T",
                        Description = "Dimension text. If left empty the length of the dimension will be used."
                    },
                ParamRelevance.Secondary
            ),
            new ParamDefinition(
                new Param_AnnotationTextSettings
                    {
                        Name = "Text Settings",
                        NickName = "Ts",
                        Description = "Text Settings"
                    },
                ParamRelevance.Secondary
            ),
            new ParamDefinition(
                new Param_AnnotationDimensionSettings
                    {
                        Name = "Dimension Settings",
                        NickName = "Ds",
                        Description = "Dimension Settings"
                    },
                ParamRelevance.Secondary
            ),
            new ParamDefinition(
                new Param_AnnotationArrowSettings
                    {
                        Name = "Arrow Settings",
                        NickName = "As",
                        Description = "Arrow Settings"
                    },
                ParamRelevance.Secondary
            ),
            new ParamDefinition(
                new Param_AnnotationUnitsSettings
                    {
                        Name = "Units Settings",
                        NickName = "Us",
                        Description = "Units Settings"
                    },
                ParamRelevance.Secondary
            ),
            new ParamDefinition(
                new Param_AnnotationToleranceSettings
                    {
                        Name = "Tolerance Settings",
                        NickName = "Ts",
                        Description = "Tolerance Settings"
                    },
                ParamRelevance.Secondary
            ),
        };
        protected override Bitmap Icon { get { return UIUtility.LoadSVG("ArcDimension"); } }
        #endregion

        /// <summary>
        /// Registers under the module's components category in the Annotations subcategory.
        /// </summary>
        public Component_AngularDimensionFromArc() : base("Angle Dimension (Arc)", "Arc Dimension", "Angle Dimension From Arcs", ModuleOptions.ComponentsCategory, "Annotations")
        {
        }

        protected override ParamDefinition[] Inputs { get { return inputs; } }
        protected override ParamDefinition[] Outputs { get { return outputs; } }

        protected override void SolveInstance(IGH_DataAccess DA)
        {
            int inputIndex = 0;
            // Only a failed read of the dimension input stops the solve; every input may be
            // missing and leaves its variable null.
            if (!TryGetData(DA, inputs[inputIndex++].Param.Name, out GH_AngularDimension m_inputDimension))
                return;

            // Arc and offset are nullable so that a missing input can be told apart from a zero
            // value: a null arc makes the code derive one from the dimension below, and a null
            // offset counts as 0.
            TryGetData(DA, inputs[inputIndex++].Param.Name, out Arc? m_arc);
            TryGetData(DA, inputs[inputIndex++].Param.Name, out double? m_offset);
            TryGetData(DA, inputs[inputIndex++].Param.Name, out string m_textOverride);
            TryGetData(DA, inputs[inputIndex++].Param.Name, out GH_AnnotationTextSettings m_textSettings);
            TryGetData(DA, inputs[inputIndex++].Param.Name, out GH_AnnotationDimensionSettings m_dimensionSettings);
            TryGetData(DA, inputs[inputIndex++].Param.Name, out GH_AnnotationArrowSettings m_arrowSettings);
            TryGetData(DA, inputs[inputIndex++].Param.Name, out GH_AnnotationUnitsSettings m_unitSettings);
            TryGetData(DA, inputs[inputIndex++].Param.Name, out GH_AnnotationToleranceSettings m_toleranceSettings);

            // Starts from the input dimension's own style overrides, or null when no dimension was
            // supplied; each settings object that is present then writes into that instance in the
            // order text, dimension, arrow, units, tolerance. The instance is passed by ref, so
            // any call may replace it.
            var dimOverrides = m_inputDimension?.GetOverrides();
            m_textSettings?.GetDimensionStyle(ref dimOverrides);
            m_dimensionSettings?.GetDimensionStyle(ref dimOverrides);
            m_arrowSettings?.GetDimensionStyle(ref dimOverrides);
            m_unitSettings?.GetDimensionStyle(ref dimOverrides);
            m_toleranceSettings?.GetDimensionStyle(ref dimOverrides);

            // Works on a duplicate so the incoming dimension is left unchanged; the result is null
            // when the input value is missing or is not an AngularDimension.
            AngularDimension m_dim = m_inputDimension?.Value?.Duplicate() as AngularDimension;
            if (m_dim == null)
            {
                // With no dimension supplied, a quarter arc of π/2 on world XY is built, with the
                // offset clamped up to double.Epsilon as its radius so that a zero or negative
                // offset still gives a positive radius. The second argument works out to 0: with
                // offset 5 the radius is 5 and Max(0, 5 - 5) is 0; with offset -2 it is Max(0, -2
                // - ε), which is also 0.
                m_offset = m_offset ?? 0.0;
                m_dim = new AngularDimension(
                    new Arc(
                        new Circle(Plane.WorldXY, Math.Max(m_offset.Value, double.Epsilon)),
                        Math.PI / 2.0
                    ),
                    Math.Max(0, m_offset.Value - Math.Max(m_offset.Value, double.Epsilon))
                );
                // For a zero or negative offset the radius is only the clamp value, so the
                // dimension line point is placed at the 2D origin of the dimension plane instead.
                if (m_offset < double.Epsilon)
                    m_dim.DimlinePoint = Point2d.Origin;
            }

            if (m_arc == null)
            {
                // With no guide arc, one is rebuilt from the dimension in its plane's 2D
                // coordinates, and its radius is the distance from the dimension line point to the
                // center point.
                var dimlinePoint = m_dim.DimlinePoint;
                var centerPoint = m_dim.CenterPoint;
                var offset = dimlinePoint.DistanceTo(centerPoint);
                // A zero distance switches the arc ends from the arrow points to the definition
                // points.
                var startArrowPoint = offset == 0 ? m_dim.DefPoint1 : m_dim.ArrowPoint1;
                var endArrowPoint = offset == 0 ? m_dim.DefPoint2 : m_dim.ArrowPoint2;
                // Angles come from Atan2 of each 2D point, measured about the plane origin: a
                // start of (1, 0) and an end of (0, 1) give the interval 0 to π/2 (about 1.571).
                var arcRange = new Interval(Math.Atan2(startArrowPoint.Y, startArrowPoint.X), Math.Atan2(endArrowPoint.Y, endArrowPoint.X));
                m_arc = new Arc(new Circle(m_dim.Plane, offset), arcRange);
            }

            // Arc is a struct, so this is a copy and growing its radius leaves m_arc untouched. A
            // guide radius of 10 with offset 2 gives a copy of radius 12, and a null offset adds
            // nothing.
            var locationArc = m_arc.Value;
            locationArc.Radius += m_offset ?? 0.0;
            // The guide arc's start and end fix where the angle is measured, while the enlarged
            // copy's start, end and midpoint place the two arrows and the dimension line. A
            // positive offset therefore moves them outward from the guide arc, and a negative
            // offset moves them inward.
            m_dim.AdjustFromPoints(m_arc.Value.Plane, m_arc.Value.StartPoint, m_arc.Value.EndPoint, locationArc.StartPoint, locationArc.EndPoint, locationArc.MidPoint);

            // Overrides are applied to the new wrapper after the geometry is set. dimOverrides can
            // still be null when no dimension was supplied and no settings call replaced it.
            var m_dimension = new GH_AngularDimension(m_dim);
            m_dimension.SetOverrides(dimOverrides);

            // Mask, text and wrapping are carried over from the input dimension. With no input the
            // comparison is false, so the mask does not use the viewport color.
            m_dimension.Value.MaskUsesViewportColor = m_inputDimension?.Value?.MaskColorSource == Rhino.DocObjects.DimensionStyle.MaskType.BackgroundColor;
            // A supplied text override takes precedence over the input's formula; ?? falls through
            // only on null.
            m_dimension.Value.TextFormula = m_textOverride ?? m_inputDimension?.Value?.TextFormula;
            // Wrapping is applied again only when the input dimension's text was wrapped.
            if (m_inputDimension?.Value?.TextIsWrapped == true)
                m_dimension.Value.WrapText();

            // Each output value is supplied as a lambda. The settings outputs are rebuilt from the
            // combined overrides instead of echoing the inputs, so they also carry the input
            // dimension's own style when no settings were wired.
            int outputIndex = 0;
            TrySetData(DA, outputs[outputIndex++].Param.Name, () => { return m_dimension; } );
            TrySetData(DA, outputs[outputIndex++].Param.Name, () => { return m_dimension.Arc; } );
            TrySetData(DA, outputs[outputIndex++].Param.Name, () => { return m_dimension.Offset; } );
            TrySetData(DA, outputs[outputIndex++].Param.Name, () => { return m_dimension.Value.PlainUserText; } );
            TrySetData(DA, outputs[outputIndex++].Param.Name, () => { return GH_AnnotationTextSettings.Attributes.From(dimOverrides); });
            TrySetData(DA, outputs[outputIndex++].Param.Name, () => { return GH_AnnotationDimensionSettings.Attributes.From(dimOverrides); });
            TrySetData(DA, outputs[outputIndex++].Param.Name, () => { return GH_AnnotationArrowSettings.Attributes.From(dimOverrides); });
            TrySetData(DA, outputs[outputIndex++].Param.Name, () => { return GH_AnnotationUnitsSettings.Attributes.From(dimOverrides); });
            TrySetData(DA, outputs[outputIndex++].Param.Name, () => { return GH_AnnotationToleranceSettings.Attributes.From(dimOverrides); });
        }
    }
}
