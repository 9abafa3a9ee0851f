/*
 * Builds or edits a Rhino centermark annotation inside Grasshopper. When a curve is supplied, a
 * new centermark is placed at the center of the curve's osculating circle at a chosen parameter.
 * Otherwise the incoming centermark is shallow-copied, or a default one is created. Dimension
 * overrides come from the incoming centermark and are merged with any supplied dimension settings.
 * The result is applied to the output centermark, which is returned with its origin, its radius
 * and the resulting settings.
 */
using Grasshopper.Kernel;
using Grasshopper.Rhinoceros.Annotations;
using Grasshopper.Rhinoceros.Annotations.Params;
using Grasshopper.Kernel.Parameters;
using Rhino;
using Rhino.Geometry;
using System;

namespace IOComponents.ModelAttributes
{
    public class Component_Centermark : ZuiComponent
    {
        #region Parameters

        /// <summary>
        /// SolveInstance reads these by position through an incrementing index, so reordering the
        /// entries here changes which value each read receives.
        /// </summary>
        private static readonly ParamDefinition[] inputs = new ParamDefinition[]
        {
            new ParamDefinition(
            new Param_Centermark()
            {
                Name = "Centermark",
                NickName = "C",
                Description = "The Rhino centermark",
                Optional = true,
            },
            ParamRelevance.Binding
            ),
            new ParamDefinition(
            new Param_Curve()
            {
                Name = "Curve",
                NickName = "Cv",
                Description = "The planar curve to assign the centermark.",
                Optional = true
            },
            ParamRelevance.Primary
            ),
            new ParamDefinition(
            new Param_Number()
            {
                Name = "Parameter",
                NickName = "t",
                Description = "Parameter on the curve domain to mark the center from",
                Optional = true
            },
            ParamRelevance.Primary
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
        };

        /// <summary>
        /// Every write in SolveInstance follows this order, including the infinite-radius branch,
        /// so entries must stay in step with those writes.
        /// </summary>
        private static readonly ParamDefinition[] outputs = new ParamDefinition[]
        {
            new ParamDefinition(
            new Param_Centermark()
            {
                Name = "Centermark",
                NickName = "C",
                Description = "The Rhino centermark",
            },
            ParamRelevance.Binding
            ),
            new ParamDefinition(
            new Param_Point()
            {
                Name = "Center Point",
                NickName = "Cp",
                Description = "The location of the centermark",
                Hidden = true
            },
            ParamRelevance.Primary
            ),
            new ParamDefinition(
            new Param_Number()
            {
                Name = "Radius",
                NickName = "R",
                Description = "The radius of the curve at the parameter",
            },
            ParamRelevance.Primary
            ),
            new ParamDefinition(
            new Param_AnnotationDimensionSettings()
            {
                Name = "Dimension Settings",
                NickName = "Ds",
                Description = "Dimension Settings",
            },
            ParamRelevance.Secondary
            ),
        };

        #endregion

        #region Properties

        public override GH_Exposure Exposure => GH_Exposure.secondary;
        public override Guid ComponentGuid => new Guid("{413327a1-b01a-4de2-a9f1-71cfdce98e47}");
        protected override System.Drawing.Bitmap Icon => UIUtility.LoadSVG("Centermark");

        #endregion

        public Component_Centermark()
          : base("Centermark", "Centermark", "Centermark", ModuleOptions.ComponentsCategory, "Annotations")
        { }

        protected override ParamDefinition[] Inputs => inputs;
        protected override ParamDefinition[] Outputs => outputs;

        protected override void SolveInstance(IGH_DataAccess DA)
        {
            int autoI = 0;
            // Inputs
            if (!TryGetData<GH_Centermark>(DA, inputs[autoI++]?.Name, out var centermark))
                return;

            // Whether these reads succeed is ignored, so a missing curve, parameter or settings
            // input simply leaves the variable null and selects the fallbacks below.
            TryGetData<Curve>(DA, inputs[autoI++]?.Name, out var crv);
            TryGetData<double>(DA, inputs[autoI++]?.Name, out double? parameter);
            TryGetData<GH_AnnotationDimensionSettings>(DA, inputs[autoI++]?.Name, out var gh_settings);

            var dimOverrides = centermark?.GetOverrides();
            // Passed by ref so the settings can fill in or replace the overrides taken from the
            // incoming centermark; the merged result is applied to the new centermark and reported
            // on the last output.
            gh_settings?.GetDimensionStyle(ref dimOverrides);

            Centermark m_centermark = null;
            if (crv is object)
            {
                // A zero-length curve has no usable point, tangent or curvature, so the solve
                // stops with an error instead of building a centermark.
                if (crv.GetLength() is var crvLength && crvLength <= 0)
                {
                    AddRuntimeMessage(GH_RuntimeMessageLevel.Error, $"Curve length must be greater than zero.");
                    return;
                }

                // Without a parameter the middle of the domain is used, e.g. a domain of 0 to 10
                // gives t = 5.
                parameter ??= crv.Domain.Mid;
                var point = crv.PointAt(parameter.Value);
                var tangent = crv.TangentAt(parameter.Value);
                var curvature = crv.CurvatureAt(parameter.Value);

                var curvatureMagnitude = curvature.Length;
                // Near-zero curvature means the curve is straight there and no finite center
                // exists.
                if (curvatureMagnitude < RhinoMath.SqrtEpsilon)
                {
                    AddRuntimeMessage(GH_RuntimeMessageLevel.Warning, $"Radius is infinite at: {parameter.Value}");

                    // A separate counter walks the outputs in the same order as the normal path,
                    // yielding a null centermark, no point and an infinite radius.
                    int autoInf = 0;
                    TrySetData(DA, outputs[autoInf++]?.Name, () => (GH_Centermark)null);
                    TrySetData(DA, outputs[autoInf++]?.Name, () => (Point3d?)null);
                    TrySetData(DA, outputs[autoInf++]?.Name, () => double.PositiveInfinity);
                    TrySetData(DA, outputs[autoInf++]?.Name, () => (GH_AnnotationDimensionSettings)null);

                    return;
                }

                // The curvature vector points toward the center and has length 1/R. Dividing by
                // its squared length gives a vector of length R, e.g. curvature length 0.5 gives
                // 0.5 / 0.25 = 2 = R.
                var curvatureVector = curvature / (curvatureMagnitude * curvatureMagnitude);
                // Doubling that vector reaches the point diametrically opposite, so the circle
                // through the point, tangent to the curve there, is the osculating circle and its
                // plane origin is the center.
                var circle = new Circle(point, tangent, point + curvatureVector * 2);
                m_centermark = new Centermark(circle.Plane, crv, parameter.Value);
            }
            else
                m_centermark = centermark?.Value.DuplicateShallow() as Centermark ?? new Centermark();

            // Process
            var m_dimension = new GH_Centermark(m_centermark);
            // Overrides are applied after wrapping, so they take effect whether the centermark
            // came from a curve, a copy or a default.
            m_dimension.SetOverrides(dimOverrides);

            if (gh_settings is object)
            {
                // The null-coalescing keeps the centermark's own style and size wherever the
                // settings leave them unset.
                m_dimension.Value.CentermarkStyle = gh_settings.CentermarkStyle ?? m_dimension.Value.CentermarkStyle;
                m_dimension.Value.CentermarkSize = gh_settings.CentermarkSize ?? m_dimension.Value.CentermarkSize;
            }

            // Output
            int autoO = 0;
            TrySetData(DA, outputs[autoO++]?.Name, () => m_dimension);
            TrySetData(DA, outputs[autoO++]?.Name, () => m_dimension.Value.Plane.Origin);
            TrySetData(DA, outputs[autoO++]?.Name, () => m_dimension.Value.Radius);
            // The settings output is rebuilt from the merged overrides rather than passing the
            // input settings through.
            TrySetData(DA, outputs[autoO++]?.Name, () => GH_AnnotationDimensionSettings.Attributes.From(dimOverrides));
        }
    }
}
