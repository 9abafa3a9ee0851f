/*
 * Builds or edits a Rhino centermark annotation and splits it back into its plane, center point,
 * radius, style and dimension settings. SolveInstance reads the six inputs in array order. When
 * one of the non-centermark inputs is set, it starts from a shallow copy of the incoming
 * centermark (or a new one) and picks a plane. It then finds the center from the osculating circle
 * at a curve parameter, from an arc or ellipse, or from the area centroid of a closed planar
 * curve. Dimension settings go into the overrides before the result is wrapped and written to the
 * outputs, and while the component is selected DrawViewportWires previews each output centermark's
 * radius as a dashed circle.
 */
using System;
using System.Linq;
using Grasshopper.Kernel;
using Rhino;
using Rhino.Display;
using Rhino.DocObjects;
using Rhino.Geometry;
using Rhino.Runtime;
using Grasshopper.Kernel.Types;
using Grasshopper.Rhinoceros.Annotations;
using Grasshopper.Kernel.Parameters;
using Grasshopper.Rhinoceros.Annotations.Params;
using Properties = IOComponents.Properties;

namespace IOComponents.Rhinoceros.Annotations
{
    public sealed class Component_Centermark : Component_Annotation
    {
        /// <summary>
        /// SolveInstance reads these by position, so the order here (centermark, plane, curve,
        /// parameter, style, settings) must match the order of its TryGetData calls. Every input is
        /// optional, so a centermark can be fed in alone and only decomposed.
        /// </summary>
        private static readonly ParamDefinition[] inputs = new ParamDefinition[]
        {
            new ParamDefinition
            (
                new Param_Centermark()
                {
                    Name = "Centermark",
                    NickName = "C",
                    Description = "The Rhino centermark",
                    Optional = true
                }, ParamRelevance.Binding
            ),
            new ParamDefinition
            (
                new Param_Plane()
                {
                    Name = "Plane",
                    NickName = "P",
                    Description = "Plane that this annotation lies on.",
                    Optional = true,
                    Hidden = true
                },
                ParamRelevance.Primary
            ),
            new ParamDefinition
            (
                new Param_Curve()
                {
                    Name = "Curve",
                    NickName = "Cv",
                    Description = "The planar curve to assign the centermark.",
                    Optional = true,
                    Reparameterize = true
                },
                ParamRelevance.Primary
            ),
            new ParamDefinition
            (
                new Param_Number()
                {
                    Name = "Parameter",
                    NickName = "t",
                    Description = "Parameter on the curve domain to mark the center from",
                    Optional = true
                },
                ParamRelevance.Primary
            ),
            new ParamDefinition
            (
                new Param_ModelAnnotationStyle()
                {
                    Name = "Style",
                    NickName = "As",
                    Description = "The annotation style.",
                    Optional = true
                },
                ParamRelevance.Primary
            ),
            new ParamDefinition
            (
                new Param_AnnotationDimensionSettings()
                {
                    Name = "Dimension Settings",
                    NickName = "Di",
                    Description = "Dimension Settings",
                    Optional = true
                },
                ParamRelevance.Secondary
            )
        };

        /// <summary>
        /// Written by position at the end of SolveInstance. The Radius slot stays empty for
        /// centermarks without a defined radius, such as those built from an ellipse or a closed
        /// free-form curve.
        /// </summary>
        private static readonly ParamDefinition[] outputs = new ParamDefinition[]
        {
            new ParamDefinition
            (
                new Param_Centermark()
                {
                    Name = "Centermark",
                    NickName = "C",
                    Description = "The Rhino centermark"
                },
                ParamRelevance.Binding
            ),
            new ParamDefinition
            (
                new Param_Plane()
                {
                    Name = "Plane",
                    NickName = "P",
                    Description = "Plane that this annotation lies on.",
                    Hidden = true
                },
                ParamRelevance.Primary
            ),
            new ParamDefinition
            (
                new Param_Point()
                {
                    Name = "Center Point",
                    NickName = "Cp",
                    Description = "The location of the centermark",
                    Hidden = true
                },
                ParamRelevance.Primary
            ),
            new ParamDefinition
            (
                new Param_Number()
                {
                    Name = "Radius",
                    NickName = "R",
                    Description = "The radius of the curve at the parameter"
                },
                ParamRelevance.Primary
            ),
            new ParamDefinition
            (
                new Param_ModelAnnotationStyle()
                {
                    Name = "Style",
                    NickName = "As",
                    Description = "The annotation style."
                },
                ParamRelevance.Primary
            ),
            new ParamDefinition
            (
                new Param_AnnotationDimensionSettings()
                {
                    Name = "Dimension Settings",
                    NickName = "Di",
                    Description = "Dimension Settings"
                },
                ParamRelevance.Secondary
            ),
        };

        public override GH_Exposure Exposure => GH_Exposure.primary | GH_Exposure.obscure;

        /// <summary>
        /// Grasshopper matches saved instances of this component by this GUID, so changing it
        /// breaks existing definitions.
        /// </summary>
        public override Guid ComponentGuid => new Guid("{413327a1-b01a-4de2-a9f1-71cfdce98e47}");

        protected override System.Drawing.Bitmap Icon => BitmapExtension.LoadSVG("Centermark");

        public Component_Centermark() : base("Centermark", "Centermark", "Centermark", ModuleOptions.ComponentsCategory, "Annotations") {}

        protected override ParamDefinition[] Inputs => inputs;
        protected override ParamDefinition[] Outputs => outputs;

        protected override void SolveInstance(IGH_DataAccess DA)
        {
            int index = 0;

            // Get inputs
            if (!TryGetData(DA, inputs[index++].Param.Name, out GH_Centermark centermark))
                return;
            // Read as a nullable Plane so that an unset input can be told apart from a real plane
            // such as WorldXY.
            if (!TryGetData(DA, inputs[index++].Param.Name, out Plane? plane))
                return;
            if (!TryGetData(DA, inputs[index++].Param.Name, out Curve curve))
                return;
            // Nullable so that an empty Parameter selects the arc, ellipse or centroid path below
            // instead of evaluating the curve.
            if (!TryGetData(DA, inputs[index++].Param.Name, out double? parameter))
                return;
            if (!TryGetData(DA, inputs[index++].Param.Name, out Grasshopper.Rhinoceros.Annotations.ModelAnnotationStyle style))
                return;
            if (!TryGetData(DA, inputs[index++].Param.Name, out AnnotationDimensionSettings settings))
                return;

            // Format Centermark
            if (AnyHasValue(plane, curve, parameter, style, settings))
            {
                // Create centermark
                Centermark value = (centermark?.Value.DuplicateShallow() as Centermark) ?? new Centermark();

                // Determine Value
                Plane centermarkPlane = Plane.WorldXY;

                // The plane is chosen in this priority: the explicit Plane input, then the
                // incoming centermark's plane, then WorldXY.
                if (centermark?.Value != null)
                    centermarkPlane = centermark.Value.Plane;
                if (plane.HasValue)
                    centermarkPlane = plane.Value;

                // Set Values of Centermark
                value.Plane = centermarkPlane;

                // With a parameter but no curve, a circle is built from the incoming centermark's
                // radius so the parameter has something to evaluate. With no incoming centermark
                // the radius is NaN, which fails IsValidDouble and gives a unit circle, as does a
                // radius below ZeroTolerance.
                if (curve == null && parameter != null)
                {
                    // Build a circle from the existing centermark radius
                    double radius = RhinoMath.IsValidDouble(centermark?.Value.Radius ?? double.NaN) ? centermark.Value.Radius : 1.0;
                    curve = new ArcCurve(new Circle(centermarkPlane, radius < RhinoMath.ZeroTolerance ? 1.0 : radius));
                    int param_index = Params.IndexOfInputParam("Curve");
                    // The domain is set to 0..1 when the Curve input cannot be found or has
                    // Reparameterize on, so t means the same thing here as on a reparameterized
                    // input curve.
                    if (param_index < 0 || ((Params.Input[param_index] as Param_Curve)?.Reparameterize ?? false))
                        curve.Domain = new Interval(0.0, 1.0);
                    // Cleared so that the centermark built below takes the curvature circle's
                    // plane rather than the explicit Plane input.
                    plane = null;
                }
                else
                {
                    // Rejects curves shorter than SqrtEpsilon as well as invalid ones, and returns
                    // before any output is written.
                    if (curve != null && (curve.IsShort(RhinoMath.SqrtEpsilon) || !curve.IsValid))
                    {
                        AddRuntimeMessage(GH_RuntimeMessageLevel.Warning, "Curve is too short or invalid.");
                        return;
                    }
                }
                if (parameter != null)
                {
                    // Projecting onto the chosen plane keeps the evaluated point and curvature in
                    // the plane the centermark lies on. If projection returns null, the
                    // unprojected curve is used.
                    curve = Curve.ProjectToPlane(curve, centermarkPlane) ?? curve;
                    Point3d point = curve.PointAt(parameter.Value);
                    Vector3d tan = curve.TangentAt(parameter.Value);
                    Vector3d curvature = curve.CurvatureAt(parameter.Value);
                    // The curvature vector points toward the center and has magnitude 1/radius, so
                    // a near-zero length means a straight stretch with no finite center.
                    double length = curvature.Length;
                    if (length < RhinoMath.SqrtEpsilon)
                    {
                        AddRuntimeMessage(GH_RuntimeMessageLevel.Remark, $"Radius is infinite at: {parameter.Value}");
                        // The first five outputs receive null in order, except Radius, which
                        // receives positive infinity.
                        int output_index = 0;
                        TrySetData(DA, outputs[output_index++].Param.Name, () => null as GH_Centermark);
                        TrySetData(DA, outputs[output_index++].Param.Name, () => null as Rhino.Geometry.Plane?);
                        TrySetData(DA, outputs[output_index++].Param.Name, () => null as Point3d?);
                        TrySetData(DA, outputs[output_index++].Param.Name, () => double.PositiveInfinity);
                        TrySetData(DA, outputs[output_index++].Param.Name, () => null as AnnotationDimensionSettings);
                        return;
                    }
                    // Dividing by the squared length rescales the curvature vector to the radius.
                    // For radius 2, |k| is 0.5 and k/0.25 has length 2, reaching the center.
                    Vector3d toCenter = curvature / (length * length);
                    // Given the tangent and the point two radii along toCenter (diametrically
                    // opposite), this gives the osculating circle. Only its plane is used, because
                    // the centermark is built from the curve and parameter.
                    Circle curvature_circle = new Circle(point, tan, point + toCenter * 2.0);
                    value = new Centermark(plane ?? curvature_circle.Plane, curve, parameter.Value);
                }
                else
                {
                    if (curve != null)
                    {
                        // An arc or circle gives an exact center and radius.
                        if (curve.TryGetArc(out Arc arc))
                        {
                            value = new Centermark(plane ?? arc.Plane, arc.Center, arc.Radius);
                        }
                        else if (curve.TryGetEllipse(out Ellipse ellipse))
                        {
                            // An ellipse has a center but no single radius, so NaN is stored. NaN
                            // later appears as an empty Radius output and suppresses the preview
                            // circle.
                            value = new Centermark(plane ?? ellipse.Plane, ellipse.Center, double.NaN);
                        }
                        else
                        {
                            // Any other curve must be closed, planar and have computable area
                            // properties, and its centroid becomes the center; if any of these
                            // fails, the else branch reports a remark and returns without outputs.
                            if (curve.IsClosed && curve.TryGetPlane(out Plane curve_plane) && AreaMassProperties.Compute(curve) is AreaMassProperties amp)
                            {
                                using (amp)
                                {
                                    // The Y axis is the cross product of the chosen plane's normal
                                    // with the curve plane's X axis. When X lies in the chosen
                                    // plane, the result keeps the curve's X direction and has the
                                    // chosen plane's normal.
                                    curve_plane = new Plane(amp.Centroid, curve_plane.XAxis, Vector3d.CrossProduct(centermarkPlane.ZAxis, curve_plane.XAxis));
                                    value = new Centermark(plane ?? curve_plane, curve_plane.Origin, double.NaN);
                                }
                            }
                            else
                            {
                                AddRuntimeMessage(GH_RuntimeMessageLevel.Remark, "Failed to found a curve center if no Parameter is provided.");
                                return;
                            }
                        }
                    }
                }

                // Setup overrides
                Grasshopper.Rhinoceros.Annotations.ModelAnnotationStyle overrides = centermark?.Overrides;

                if (AnyHasValue(settings))
                {
                    // Settings are merged into attributes taken from the existing overrides, or
                    // into a fresh attribute set when there are none.
                    var attributes = overrides?.ToAttributes() ?? new Grasshopper.Rhinoceros.Annotations.ModelAnnotationStyle.Attributes();
                    if (settings != null)
                        attributes.DimensionSettings = settings;

                    overrides = attributes;
                }

                // Create new annotation
                centermark = new GH_Centermark(value, style ?? centermark?.Style);

                // Set overrides
                if (overrides != null)
                    centermark.Overrides = overrides;

                // Pass through dimension overrides to the new annotation
                if (settings != null)
                {
                    // CentermarkStyle and CentermarkSize are nullable on the settings, and a null
                    // member keeps the value already on the centermark.
                    centermark.Value.CentermarkStyle = settings.CentermarkStyle ?? centermark.Value.CentermarkStyle;
                    centermark.Value.CentermarkSize = settings.CentermarkSize ?? centermark.Value.CentermarkSize;
                }

            }

            // Set Outputs
            if (centermark?.Value != null)
            {
                int index_out = 0;
                TrySetData(DA, outputs[index_out++].Param.Name, () => centermark);
                TrySetData(DA, outputs[index_out++].Param.Name, () => centermark.Value.Plane);
                TrySetData(DA, outputs[index_out++].Param.Name, () => centermark.Value.Plane.Origin);
                // A NaN radius becomes null, so the Radius output stays empty instead of carrying
                // NaN.
                TrySetData(DA, outputs[index_out++].Param.Name, () => !double.IsNaN(centermark.Value.Radius) ? (double?)centermark.Value.Radius : null);
                TrySetData(DA, outputs[index_out++].Param.Name, () => centermark.Style);
                TrySetData(DA, outputs[index_out++].Param.Name, () => centermark.Overrides?.DimensionSettings);
            }
        }

        public override void DrawViewportWires(IGH_PreviewArgs args)
        {
            base.DrawViewportWires(args);

            if (Attributes.Selected)
            {
                // AllData(true) flattens every branch of the first output and skips nulls.
                var goos = Params.Output[0].VolatileData.AllData(true);
                var centermarks = goos.OfType<GH_Centermark>();
                foreach (var goo in centermarks)
                {
                    // Draw Curvature Radius of Circle
                    if (goo.Value is Centermark centermark && RhinoMath.IsValidDouble(centermark.Radius))
                    {
                        using (ArcCurve crv = new ArcCurve(new Circle(centermark.Plane, centermark.Radius)))
                        {
                            // Drawn in the locked-object colour, with the default curve thickness
                            // scaled by DPI so it matches other wires on high-resolution displays.
                            DisplayPen pen = new DisplayPen()
                            {
                                Color = Rhino.ApplicationSettings.AppearanceSettings.LockedObjectColor,
                                Thickness = args.DefaultCurveThickness * args.Display.DpiScale,
                                PatternBySegment = false,
                                PatternLengthInWorldUnits = false,
                            };
                            // A 15/15 dash and gap pattern. With PatternLengthInWorldUnits off
                            // these are screen lengths, so the dashing looks the same at any zoom.
                            pen.SetPattern(new float[] { 15.0f, 15.0f});
                            args.Display.DrawCurve(crv, pen);
                        }
                    }
                }
            }
        }
    }
}
