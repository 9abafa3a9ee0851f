/*
 * Builds or edits a Rhino aligned linear dimension from an optional existing dimension, two
 * points, an offset, a plane, a text override and five groups of style settings, then outputs the
 * result with its points, offset, plane, text and settings. SolveInstance reads the inputs in
 * array order and merges each settings group into the input dimension's style overrides. When both
 * points are given, it builds a fresh LinearDimension on a plane through them; otherwise it keeps
 * a shallow copy of the input dimension. It then applies the overrides, mask, text and wrapping,
 * and reads the 3D points back to fill the outputs.
 */
using Grasshopper.Kernel;
using Grasshopper.Kernel.Parameters;
using Grasshopper.Rhinoceros.Annotations;
using Grasshopper.Rhinoceros.Annotations.Params;
using Rhino;
using Rhino.DocObjects;
using Rhino.Geometry;
using System;
using System.Drawing;
using System.Linq;

namespace IOComponents.ModelAttributes
{
    public class Component_AlignedDimension : ZuiComponent
    {
        /// <summary>
        /// Input definitions, consumed positionally by SolveInstance through an incrementing index,
        /// so reordering entries here changes which value each TryGetData call reads. Values are
        /// looked up by Name, not NickName, so a repeated NickName does not change which value is
        /// read. All inputs are optional.
        /// </summary>
        static readonly ParamDefinition[] inputs = new ParamDefinition[]{
            new ParamDefinition(
                new Param_LinearDimension()
                {
                    Name = "Aligned Dimension",
                    NickName = "A",
                    Description = "The Rhino aligned dimension",
                    Optional = true,
                },
                ParamRelevance.Binding
            ),
            new ParamDefinition(
                new Param_Point()
                {
                    Name = "Point A",
                    NickName = "A",
                    Description = "First dimension point",
                    Optional = true
                },
                ParamRelevance.Binding
            ),
            new ParamDefinition(
                new Param_Point()
                {
                    Name = "Point B",
                    NickName = "B",
                    Description = "Second dimension point",
                    Optional = true
                },
                ParamRelevance.Binding
            ),
            new ParamDefinition(
                new Param_Number()
                {
                    Name = "Offset",
                    NickName = "O",
                    Description = "Offset for the base line.",
                    Optional = true
                },
                ParamRelevance.Binding
            ),
            new ParamDefinition(
                new Param_Plane()
                {
                    Name = "Plane",
                    NickName = "P",
                    Description = "Plane that this annotation lies on.",
                    Optional = true
                },
                ParamRelevance.Primary
            ),
            new ParamDefinition(
                new Param_String()
                {
                    Name = "Text Override",
                    NickName = "T",
                    Description = "Dimension text. If left empty the length of the dimension will be used.",
                    Optional = true
                },
                ParamRelevance.Secondary
            ),
            new ParamDefinition(
                new Param_AnnotationTextSettings()
                {
                    Name = "Text Settings",
                    NickName = "Ts",
                    Description = "Text Settings",
                    Optional = true
                },
                ParamRelevance.Secondary
            ),
            new ParamDefinition(
                new Param_AnnotationDimensionSettings()
                {
                    Name = "Dimension Settings",
                    NickName = "Ds",
                    Description = "Dimension Settings",
                    Optional = true
                },
                ParamRelevance.Secondary
            ),
            new ParamDefinition(
                new Param_AnnotationArrowSettings()
                {
                    Name = "Arrow Settings",
                    NickName = "As",
                    Description = "Arrow Settings",
                    Optional = true
                },
                ParamRelevance.Secondary
            ),
            new ParamDefinition(
                new Param_AnnotationUnitsSettings()
                {
                    Name = "Units Settings",
                    NickName = "Us",
                    Description = "Units Settings",
                    Optional = true
                },
                ParamRelevance.Secondary
            ),
            new ParamDefinition(
                new Param_AnnotationToleranceSettings()
                {
                    Name = "Tolerance Settings",
                    NickName = "Ts",
                    Description = "Tolerance Settings",
                    Optional = true
                },
                ParamRelevance.Secondary)
        };

        /// <summary>
        /// Output definitions, written positionally by SolveInstance in the same order as the
        /// TrySetData calls. The point and plane outputs set Hidden, which keeps them out of the
        /// viewport preview.
        /// </summary>
        static readonly ParamDefinition[] outputs = new ParamDefinition[]{
            new ParamDefinition(
                new Param_LinearDimension()
                {
                    Name = "Aligned Dimension",
                    NickName = "A",
                    Description = "The Rhino aligned dimension",
                },
                ParamRelevance.Binding
            ),
            new ParamDefinition(
                new Param_Point()
                {
                    Name = "Point A",
                    NickName = "A",
                    Description = "First dimension point",
                    Hidden = true
                },
                ParamRelevance.Binding
            ),
            new ParamDefinition(
                new Param_Point()
                {
                    Name = "Point B",
                    NickName = "B",
                    Description = "Second dimension point",
                    Hidden = true
                },
                ParamRelevance.Binding
            ),
            new ParamDefinition(
                new Param_Number()
                {
                    Name = "Offset",
                    NickName = "O",
                    Description = "Offset for the base line."
                },
                ParamRelevance.Binding
            ),
            new ParamDefinition(
                new Param_Plane()
                {
                    Name = "Plane",
                    NickName = "P",
                    Description = "Plane that this annotation lies on.",
                    Hidden = true
                },
                ParamRelevance.Primary
            ),
            new ParamDefinition(
                new Param_String()
                {
                    Name = "Text Override",
                    NickName = "T",
                    Description = "Dimension text. If left empty the length of the dimension will be used."
                },
                ParamRelevance.Secondary
            ),
            new ParamDefinition(
                new Param_AnnotationTextSettings()
                {
                    Name = "Text Settings",
                    NickName = "Ts",
                    Description = "Text Settings"
                },
                ParamRelevance.Secondary
            ),
            new ParamDefinition(
                new Param_AnnotationDimensionSettings()
                {
                    Name = "Dimension Settings",
                    NickName = "Ds",
                    Description = "Dimension Settings"
                },
                ParamRelevance.Secondary
            ),
            new ParamDefinition(
                new Param_AnnotationArrowSettings()
                {
                    Name = "Arrow Settings",
                    NickName = "As",
                    Description = "Arrow Settings"
                },
                ParamRelevance.Secondary
            ),
            new ParamDefinition(
                new Param_AnnotationUnitsSettings()
                {
                    Name = "Units Settings",
                    NickName = "Us",
                    Description = "Units Settings"
                },
                ParamRelevance.Secondary
            ),
            new ParamDefinition(
                new Param_AnnotationToleranceSettings()
                {
                    Name = "Tolerance Settings",
                    NickName = "Ts",
                    Description = "Tolerance Settings"
                },
                ParamRelevance.Secondary)
        };

        public override GH_Exposure Exposure => GH_Exposure.primary;
        /// <summary>
        /// Grasshopper uses this GUID to identify the component in saved definitions, so it must
        /// stay fixed.
        /// </summary>
        public override Guid ComponentGuid => new Guid("{76c87974-75f6-40b1-a6f6-3ced07a6c903}");

        protected override Bitmap Icon => UIUtility.LoadSVG("AlignedDimension");

        public Component_AlignedDimension()
            : base(
                  "Aligned Dimension",
                  "Aligned Dimension",
                  "Aligned Dimension",
                  ModuleOptions.ComponentsCategory,
                  "Annotations") { }

        /// <summary>
        /// Hands the static arrays to the ZuiComponent base, which is expected to register the
        /// parameters from them.
        /// </summary>
        protected override ParamDefinition[] Inputs => inputs;
        protected override ParamDefinition[] Outputs => outputs;



        protected override void SolveInstance(IGH_DataAccess DA)
        {
            // Positional cursor into inputs; each read below advances it once.
            var i = 0;

            // The method stops with no outputs set when TryGetData returns false for the dimension
            // input. The remaining reads ignore their return values and leave the nullable locals
            // null on a miss.
            if
                (!TryGetData(DA, inputs[i++].Param.Name, out GH_LinearDimension m_input))
                return;

            TryGetData(DA, inputs[i++].Param.Name, out Point3d? m_pointA);
            TryGetData(DA, inputs[i++].Param.Name, out Point3d? m_pointB);
            TryGetData(DA, inputs[i++].Param.Name, out double? m_offset);
            TryGetData(DA, inputs[i++].Param.Name, out Plane? m_plane);
            TryGetData(DA, inputs[i++].Param.Name, out string m_text);
            TryGetData(DA, inputs[i++].Param.Name, out GH_AnnotationTextSettings m_textSettings);
            TryGetData(DA, inputs[i++].Param.Name, out GH_AnnotationDimensionSettings m_dimSettings);
            TryGetData(DA, inputs[i++].Param.Name, out GH_AnnotationArrowSettings m_arrowSettings);
            TryGetData(DA, inputs[i++].Param.Name, out GH_AnnotationUnitsSettings m_unitsSettings);
            TryGetData(DA, inputs[i++].Param.Name, out GH_AnnotationToleranceSettings m_turSettings);

            // Starts from the input dimension's style overrides, which stay null when no dimension
            // came in. Each settings group then writes its part into the same overrides by ref, in
            // the order text, dimension, arrow, units, tolerance.
            var dimOverrides = m_input?.GetOverrides();
            m_textSettings?.GetDimensionStyle(ref dimOverrides);
            m_dimSettings?.GetDimensionStyle(ref dimOverrides);
            m_arrowSettings?.GetDimensionStyle(ref dimOverrides);
            m_unitsSettings?.GetDimensionStyle(ref dimOverrides);
            m_turSettings?.GetDimensionStyle(ref dimOverrides);

            // Sign applied to the reported offset. It becomes -1 only when a negative offset is
            // given together with both points, because the measured distance used later is never
            // negative.
            var flip = 1.0;

            // Without both points, the output is a shallow duplicate of the input dimension, or an
            // empty LinearDimension when there is none.
            var m_value = m_input?.Value?.DuplicateShallow() as LinearDimension ?? new LinearDimension();
            // Rebuilds the geometry only when both points are present; a single point is ignored.
            if (m_pointA is Point3d pointA && m_pointB is Point3d pointB)
            {
                // Find the midpoint between the points
                var midPoint = (pointA + pointB) / 2.0;

                // Calculate the direction vector from A to B
                var dirVector = pointB - pointA;

                // Check if the direction vector is zero
                if (dirVector.Length < RhinoMath.ZeroTolerance)
                {
                    // Coincident points give no direction to build a plane on, so the solve ends
                    // here without setting any outputs.
                    return;
                }

                // If the dimension is not plane oriented, all we can do is align the points with the x plane. So we don't get an error
                var ortho = Vector3d.Zero;
                // Zero vector used to test whether the direction's XY projection vanishes, meaning
                // A and B are vertically stacked.
                var xy = Vector3d.Zero;
                // Picks a vector perpendicular to the direction to serve as the plane's second
                // axis. For a vertical direction such as (0,0,5), the XY projection is zero and
                // ortho becomes (5,0,0). For (3,4,0), ortho becomes (-4,3,0). In both cases the
                // dot product with the direction is zero.
                if (xy.EpsilonEquals(new Vector3d(dirVector.X, dirVector.Y, 0), RhinoMath.SqrtEpsilon))
                {
                    // Perpendicular in the XZ plane: (x,y,z)·(z,0,-x) = xz - zx = 0.
                    ortho = new Vector3d(dirVector.Z, 0, -dirVector.X);
                }
                else
                {
                    ortho = new Vector3d(-dirVector.Y, dirVector.X, 0);
                }
                
                // Create a new plane with the midpoint and dir vector as the x-axis
                var newPlane = m_plane ?? new Plane(midPoint, dirVector, ortho);

                // Map input points closest to the passed in/or newly created plane.
                var closeA = newPlane.ClosestPoint(m_pointA.Value);
                // Both points are projected onto the given plane, or onto the plane built from
                // midpoint, direction and ortho.
                var closeB = newPlane.ClosestPoint(m_pointB.Value);

                // If A to B runs along the plane's normal, the projections coincide, no dimension
                // can be drawn, and the solve ends with no outputs.
                if (closeA.DistanceTo(closeB) < RhinoMath.ZeroTolerance)
                {
                    return;
                }

                // Projected span from A to B; it becomes the dimension's X axis.
                var direction = closeB - closeA;

                // Re-bases the plane at the projected A with X along A to B. Y is normal ×
                // direction, so the plane keeps the same normal as the plane it came from.
                newPlane = new Plane(closeA, direction, Vector3d.CrossProduct(newPlane.ZAxis, direction));

                //Create a laying plane for the points to rotate in space to build the final dimension object
                //the plane must exist in the point surface to be able to rotate both points onto it
                var layout = newPlane;
                // Plane is a struct, so layout is an independent copy and the changes below do not
                // affect newPlane.
                layout.Origin = closeA;
                layout.Transform(Transform.Rotation(layout.XAxis, closeB - closeA, layout.Origin));

                // Converts the projected points to layout-plane coordinates. For closeA (0,0,0)
                // and closeB (4,0,0), this gives a = (0,0) and b = (4,0), with the dimension along
                // the plane's X axis.
                layout.ClosestParameter(closeA, out double aX, out double aY);
                var a = new Point2d(aX, aY);
                layout.ClosestParameter(closeB, out double bX, out double bY);
                var b = new Point2d(bX, bY);

                // A missing offset defaults to 1 unit; this only happens when both points are
                // present.
                if (m_offset == null)
                {
                    m_offset = 1.0;
                }

                if (m_offset < 0.0)
                {
                    flip = -1.0;
                }

                // The dimension line passes through the 2D midpoint shifted along the plane's Y
                // axis by the offset. With a = (0,0), b = (4,0) and offset 1, dimPoint is (2,1);
                // offset -1 puts it at (2,-1).
                var dimPoint = 0.5 * (a + b) + new Vector2d(0, (double)m_offset);

                // Replaces the copied dimension entirely, so only the overrides, mask, text and
                // wrapping from the input carry over below.
                m_value = new LinearDimension(layout, a, b, dimPoint);
            }

            // Wraps the dimension for output and applies the merged overrides; these may be null
            // when neither a dimension nor settings came in.
            var m_dimension = new GH_LinearDimension(m_value);
            m_dimension.SetOverrides(dimOverrides);
            // True only when an input dimension exists and its mask color source is the background
            // color; otherwise false.
            m_dimension.Value.MaskUsesViewportColor = m_input?.Value?.MaskColorSource == DimensionStyle.MaskType.BackgroundColor;

            // The text override wins; otherwise the input's user text is kept. With neither, the
            // text is set to null.
            m_dimension.Value.PlainText = m_text ?? m_input?.Value?.PlainUserText;
            // Re-applies wrapping only when the input dimension was wrapped, since the rebuilt
            // dimension does not carry that flag.
            if (m_input?.Value?.TextIsWrapped == true)
            {
                m_dimension.Value.WrapText();
            }

            // Initialised to the origin so the locals are definitely assigned; Get3dPoints
            // overwrites them.
            Point3d dimLineStart = new Point3d(Point3d.Origin);
            Point3d dimLineEnd = new Point3d(Point3d.Origin);

            Point3d arrow1End = new Point3d(Point3d.Origin);
            Point3d arrow2End = new Point3d(Point3d.Origin);

            Point3d textPoint = new Point3d(Point3d.Origin);
            Point3d measurePoint = new Point3d(Point3d.Origin);

            // Reads back the 3D points of the final dimension, so the point and offset outputs
            // reflect the dimension as built rather than the raw inputs.
            m_dimension?.Value.Get3dPoints(out dimLineStart, out dimLineEnd, out arrow1End, out arrow2End, out textPoint, out measurePoint);

            // Distance between the third and first points from Get3dPoints, signed by flip so a
            // negative input offset is reported as negative.
            var dimLineOffset = (arrow1End.DistanceTo(dimLineStart) * flip);

            // Positional cursor into outputs; the order of the calls must match the outputs array.
            // The settings outputs are rebuilt from the merged overrides, not from the individual
            // inputs.
            var o = 0;
            TrySetData(DA, outputs[o++].Param.Name, () => m_dimension);
            TrySetData(DA, outputs[o++].Param.Name, () => arrow1End);
            TrySetData(DA, outputs[o++].Param.Name, () => arrow2End);
            TrySetData(DA, outputs[o++].Param.Name, () => dimLineOffset);
            TrySetData(DA, outputs[o++].Param.Name, () => m_dimension.Value.Plane);
            TrySetData(DA, outputs[o++].Param.Name, () => m_dimension.Value.PlainUserText);
            TrySetData(DA, outputs[o++].Param.Name, () => GH_AnnotationTextSettings.Attributes.From(dimOverrides));
            TrySetData(DA, outputs[o++].Param.Name, () => GH_AnnotationDimensionSettings.Attributes.From(dimOverrides));
            TrySetData(DA, outputs[o++].Param.Name, () => GH_AnnotationArrowSettings.Attributes.From(dimOverrides));
            TrySetData(DA, outputs[o++].Param.Name, () => GH_AnnotationUnitsSettings.Attributes.From(dimOverrides));
            TrySetData(DA, outputs[o++].Param.Name, () => GH_AnnotationToleranceSettings.Attributes.From(dimOverrides));
        }
    }
}
