/*
 * Builds or edits a Rhino linear dimension in Grasshopper and then splits the result back into its
 * parts. SolveInstance reads ten optional inputs in the order of the static inputs array and
 * merges the style settings into one DimensionStyle override. It starts from a shallow copy of the
 * incoming dimension, or a blank one, and rebuilds the geometry from a base line and two points
 * when all three are given. It then applies the overrides, mask, text and wrapping, and writes the
 * outputs in the order of the outputs array. Both arrays are read by position through a running
 * index, so their order is part of the contract with SolveInstance.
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
    /// Supplies its parameter definitions to the ZuiComponent base through the Inputs and Outputs
    /// overrides and does all its work in SolveInstance.
    /// </summary>
    public class Component_LinearDimension : ZuiComponent
    {
        /// <summary>
        /// Input definitions in the exact order SolveInstance reads them. Inserting or reordering
        /// an entry shifts every later index-based lookup. Every input is optional, so any of them
        /// may arrive empty.
        /// </summary>
        static readonly ParamDefinition[] inputs =
        {
            new ParamDefinition(new Param_LinearDimension
                {
                    Name = "Linear Dimension",
                    NickName = "L",
                    Description = "The Rhino linear dimension",
                    Optional = true
                },
                ParamRelevance.Binding),
            new ParamDefinition(new Param_Line
                {
                    Name = "Base Line",
                    NickName = "Bl",
                    Description = "Dimension base line",
                    Optional = true
                },
                ParamRelevance.Binding),
            new ParamDefinition(new Param_Point
                {
                    Name = "Point A",
                    NickName = "A",
                    Description = "First dimension point",
                    Optional = true
                },
                ParamRelevance.Binding),
            new ParamDefinition(new Param_Point
                {
                    Name = "Point B",
                    NickName = "B",
                    Description = "Second dimension point",
                    Optional = true
                },
                ParamRelevance.Binding),
            new ParamDefinition(new Param_String
                {
                    Name = "Text Override",
                    NickName = "T",
                    Description = "Dimension text. If left empty the length of the dimension will be used.",
                    Optional = true
                },
                ParamRelevance.Secondary),
            new ParamDefinition(new Param_AnnotationTextSettings
                {
                    Name = "Text Settings",
                    NickName = "Ts",
                    Description = "Text Settings",
                    Optional = true
                },
                ParamRelevance.Secondary),
            new ParamDefinition(new Param_AnnotationDimensionSettings
                {
                    Name = "Dimension Settings",
                    NickName = "Ds",
                    Description = "Dimension Settings",
                    Optional = true
                },
                ParamRelevance.Secondary),
            new ParamDefinition(new Param_AnnotationArrowSettings
                {
                    Name = "Arrow Settings",
                    NickName = "As",
                    Description = "Arrow Settings",
                    Optional = true
                },
                ParamRelevance.Secondary),
            new ParamDefinition(new Param_AnnotationUnitsSettings
                {
                    Name = "Units Settings",
                    NickName = "Us",
                    Description = "Units Settings",
                    Optional = true
                },
                ParamRelevance.Secondary),
            new ParamDefinition(new Param_AnnotationToleranceSettings
                {
                    Name = "Tolerance Settings",
                    NickName = "Ts",
                    Description = "Tolerance Settings",
                    Optional = true
                },
                ParamRelevance.Secondary),
        };

        /// <summary>
        /// Mirrors the inputs one for one, so a dimension can be passed through, edited and read
        /// back. The base line and the two points are hidden by default. SolveInstance writes these
        /// by position as well.
        /// </summary>
        static readonly ParamDefinition[] outputs =
        {
            new ParamDefinition(new Param_LinearDimension
                {
                    Name = "Linear Dimension",
                    NickName = "L",
                    Description = "The Rhino linear dimension"
                },
                ParamRelevance.Binding),
            new ParamDefinition(new Param_Line
                {
                    Name = "Base Line",
                    NickName = "Bl",
                    Description = "Dimension base line",
                    Hidden = true
                },
                ParamRelevance.Binding),
            new ParamDefinition(new Param_Point
                {
                    Name = "Point A",
                    NickName = "A",
                    Description = "First dimension point",
                    Hidden = true
                },
                ParamRelevance.Binding),
            new ParamDefinition(new Param_Point
                {
                    Name = "Point B",
                    NickName = "B",
                    Description = "Second dimension point",
                    Hidden = true
                },
                ParamRelevance.Binding),
            new ParamDefinition(new Param_String
                {
                    Name = "Text Override",
                    NickName = "T",
                    Description = "Dimension text. If left empty the length of the dimension will be used."
                },
                ParamRelevance.Secondary),
            new ParamDefinition(new Param_AnnotationTextSettings
                {
                    Name = "Text Settings",
                    NickName = "Ts",
                    Description = "Text Settings"
                },
                ParamRelevance.Secondary),
            new ParamDefinition(new Param_AnnotationDimensionSettings
                {
                    Name = "Dimension Settings",
                    NickName = "Ds",
                    Description = "Dimension Settings"
                },
                ParamRelevance.Secondary),
            new ParamDefinition(new Param_AnnotationArrowSettings
                {
                    Name = "Arrow Settings",
                    NickName = "As",
                    Description = "Arrow Settings"
                },
                ParamRelevance.Secondary),
            new ParamDefinition(new Param_AnnotationUnitsSettings
                {
                    Name = "Units Settings",
                    NickName = "Us",
                    Description = "Units Settings"
                },
                ParamRelevance.Secondary),
            new ParamDefinition(new Param_AnnotationToleranceSettings
                {
                    Name = "Tolerance Settings",
                    NickName = "Ts",
                    Description = "Tolerance Settings"
                },
                ParamRelevance.Secondary),
        };

        /// <summary>
        /// Gets the exposure of the object.
        /// </summary>
        /// <value>The exposure.</value>
        public override GH_Exposure Exposure => GH_Exposure.primary;

        /// <summary>
        /// Gets the unique ID for this component. Do not change this ID after release.
        /// </summary>
        public override Guid ComponentGuid => new Guid("{e3d2df3d-8ef3-4b2d-8b05-ce68656aaa3a}");

        protected override System.Drawing.Bitmap Icon => UIUtility.LoadSVG("LinearDimension");

        /// <summary>
        /// Initializes a new instance of the <see cref="Component_LinearDimension" /> class.
        /// </summary>
        public Component_LinearDimension()
            : base(
                "Linear Dimension",
                "Linear Dimension",
                "Linear Dimension",
                ModuleOptions.ComponentsCategory,
                "Annotations")
        {
        }

        /// <summary>
        /// Both properties return the shared static arrays, so every instance uses the same
        /// definitions that SolveInstance indexes into.
        /// </summary>
        protected override ParamDefinition[] Inputs => inputs;

        protected override ParamDefinition[] Outputs => outputs;


        protected override void SolveInstance(IGH_DataAccess DA)
        {
            // Running position into inputs. Each read below takes the next name, so the reads must
            // follow the array order.
            int index = 0;

            // This is the only read whose failure stops the solve. Later code still treats
            // linearDimension as possibly null and reaches it only through null-conditional
            // access.
            if (!TryGetData(DA, inputs[index++].Param.Name, out GH_LinearDimension linearDimension)) return;

            // Nullable locals let the geometry branch below test whether the base line and both
            // points were supplied.
            TryGetData(DA, inputs[index++].Param.Name, out Line? liveDimLine);
            TryGetData(DA, inputs[index++].Param.Name, out Point3d? pointA);
            TryGetData(DA, inputs[index++].Param.Name, out Point3d? pointB);
            TryGetData(DA, inputs[index++].Param.Name, out string textOverride);
            TryGetData(DA, inputs[index++].Param.Name, out GH_AnnotationTextSettings m_txt);
            TryGetData(DA, inputs[index++].Param.Name, out GH_AnnotationDimensionSettings m_dim);
            TryGetData(DA, inputs[index++].Param.Name, out GH_AnnotationArrowSettings m_arrw);
            TryGetData(DA, inputs[index++].Param.Name, out GH_AnnotationUnitsSettings m_uns);
            TryGetData(DA, inputs[index++].Param.Name, out GH_AnnotationToleranceSettings m_tlr);

            // Starts from the incoming dimension's overrides, or null when there is none. Each
            // settings object then receives the same style by reference in turn, from text through
            // tolerance, so each can replace or change what the earlier ones set.
            DimensionStyle dimOverrides = linearDimension?.GetOverrides();
            m_txt?.GetDimensionStyle(ref dimOverrides);
            m_dim?.GetDimensionStyle(ref dimOverrides);
            m_arrw?.GetDimensionStyle(ref dimOverrides);
            m_uns?.GetDimensionStyle(ref dimOverrides);
            m_tlr?.GetDimensionStyle(ref dimOverrides);

            // The shallow copy means edits are made on a new object instead of the input value. A
            // missing input, or one that is not a LinearDimension, falls back to a new empty
            // dimension.
            var _dim = (linearDimension?.Value?.DuplicateShallow() as LinearDimension) ?? new LinearDimension();

            // Geometry is rebuilt only when all three geometric inputs are present and the base
            // line has nonzero length. Otherwise the copied or blank dimension keeps its geometry.
            if (pointA != null && pointB != null && liveDimLine != null)
            {
                var liveDimLineVal = liveDimLine.Value;
                if (liveDimLineVal.Length > 0.0)
                {
                    var a = pointA.Value;
                    var b = pointB.Value;

                    var liveDimLineVal_ = liveDimLineVal;

                    // Projects A and B onto the infinite line through the base line, not just its
                    // segment, so the projections may lie beyond its ends.
                    var projA = liveDimLineVal_.ClosestPoint(a, false);
                    var projB = liveDimLineVal_.ClosestPoint(b, false);

                    var ptDist = a.DistanceTo(b);
                    var lineDist = projA.DistanceTo(projB);

                    // Coincident points leave nothing to measure. Returning here sets no outputs
                    // at all.
                    if (ptDist < RhinoMath.ZeroTolerance) return;

                    // The working line now spans the two projections. It collapses when A and B
                    // differ only across the line, for example A=(0,0,0) and B=(0,3,0) with a base
                    // line along X. That case also returns with no outputs.
                    liveDimLineVal_.From = projA;
                    liveDimLineVal_.To = projB;

                    if (liveDimLineVal_.Length < RhinoMath.ZeroTolerance) return;

                    // Builds the dimension plane in three steps: fit it through all four points,
                    // move its origin to projA, and rotate it so its X axis points from projA to
                    // projB. The measured direction then runs along plane X.
                    Plane.FitPlaneToPoints(new[] { projA, projB, pointA.Value, pointB.Value }, out Plane plane);
                    plane.Origin = projA;
                    plane.Transform(Transform.Rotation(plane.XAxis, projB - projA, plane.Origin));
                    // Takes the plane coordinates of the two definition points and of the midpoint
                    // of the projections, which places the dimension line on the base line.
                    // Example: with a base line along world X at y=5, A=(0,0,0), B=(10,0,0) and a
                    // plane with a +Z normal, this gives first (0,-5), second (10,-5) and location
                    // (5,0).
                    plane.ClosestParameter(pointA.Value, out double s, out double t);
                    var first = new Point2d(s, t);
                    plane.ClosestParameter(pointB.Value, out s, out t);
                    var second = new Point2d(s, t);
                    plane.ClosestParameter(0.5 * (projA + projB), out s, out t);
                    var location = new Point2d(s, t);
                    _dim = new LinearDimension(plane, first, second, location);
                }
            }

            // dimOverrides is still null here when neither an input dimension nor any settings
            // object supplied a style.
            var m_dimension = new GH_LinearDimension(_dim);
            m_dimension.SetOverrides(dimOverrides);
            // Copies the mask colour choice from the input. With no input, the nullable comparison
            // is against null and yields false.
            m_dimension.Value.MaskUsesViewportColor = linearDimension?.Value?.MaskColorSource == DimensionStyle.MaskType.BackgroundColor;

            // An explicit override wins; otherwise the input's user text carries over. With
            // neither, the text is set to null.
            m_dimension.Value.PlainText = textOverride ?? linearDimension?.Value?.PlainUserText;

            // Wrapping is reapplied only when the input text was wrapped. A new dimension
            // otherwise keeps unwrapped text.
            if (linearDimension?.Value?.TextIsWrapped == true)
            {
                m_dimension.Value.WrapText();
            }

            // Origin is what the point outputs receive if the null-conditional call below does not
            // run.
            var dimPt1 = Point3d.Origin;
            var dimPt2 = Point3d.Origin;
            var arrow1End = Point3d.Origin;
            var arrow2End = Point3d.Origin;
            var kinkPoint = Point3d.Origin;
            var textPosition = Point3d.Origin;
            m_dimension?.Value?.Get3dPoints(out dimPt1, out dimPt2, out arrow1End, out arrow2End, out kinkPoint, out textPosition);
            // The Base Line output is the line between the two arrow tips of the resulting
            // dimension, not the input base line.
            var dimLine = new Line(arrow1End, arrow2End);

            // Reset to walk the outputs array in its own order.
            index = 0;
            // Each value is handed over as a delegate. All settings outputs are split back out of
            // the same merged overrides, and the text output reads the result's user text rather
            // than the raw override.
            TrySetData(DA, outputs[index++].Param.Name, () => m_dimension);
            TrySetData(DA, outputs[index++].Param.Name, () => dimLine);
            TrySetData(DA, outputs[index++].Param.Name, () => dimPt1);
            TrySetData(DA, outputs[index++].Param.Name, () => dimPt2);
            TrySetData(DA, outputs[index++].Param.Name, () => m_dimension.Value.PlainUserText);
            TrySetData(DA, outputs[index++].Param.Name, () => GH_AnnotationTextSettings.Attributes.From(dimOverrides));
            TrySetData(DA, outputs[index++].Param.Name, () => GH_AnnotationDimensionSettings.Attributes.From(dimOverrides));
            TrySetData(DA, outputs[index++].Param.Name, () => GH_AnnotationArrowSettings.Attributes.From(dimOverrides));
            TrySetData(DA, outputs[index++].Param.Name, () => GH_AnnotationUnitsSettings.Attributes.From(dimOverrides));
            TrySetData(DA, outputs[index++].Param.Name, () => GH_AnnotationToleranceSettings.Attributes.From(dimOverrides));
        }
    }
}
