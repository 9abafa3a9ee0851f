/*
 * Builds a new Rhino ordinate dimension or edits an existing one, then splits the result back into
 * its parts. SolveInstance reads the inputs in the same order as the static inputs array. If any
 * input other than the dimension itself is supplied, it rebuilds the dimension: values that were
 * not supplied come from the incoming dimension or from defaults, and a missing feature or leader
 * location is derived by projecting the other point onto the measured axis of the base plane.
 * Style overrides are merged setting by setting. The outputs are then written in the order of the
 * outputs array.
 */
using System;
using System.Linq;
using System.Drawing;

using Grasshopper.Kernel;
using Grasshopper.Kernel.Types;
using Grasshopper.Kernel.Parameters;
using Grasshopper.Rhinoceros.Annotations;

using Rhino.Geometry;

using Params = Grasshopper.Rhinoceros.Annotations.Params;

namespace IOComponents.Rhinoceros.Annotations
{
    /// <summary>
    /// Represents the IO Component that creates a new Rhino ordinate dimension.
    /// </summary>
    public sealed class Component_OrdinateDimension : Component_Annotation
    {
        #region Inputs / Outputs

        /// <summary>
        /// Input definitions shared by every instance. SolveInstance reads them with an
        /// incrementing index, so their order must match the order of the TryGetData calls. The
        /// binding dimension must stay first.
        /// </summary>
        private static readonly ZuiComponent.ParamDefinition[] inputs = new ZuiComponent.ParamDefinition[]
        {
            new ZuiComponent.ParamDefinition(new Param_OrdinateDimension()
            {
                Name = "Ordinate Dimension",
                NickName = "O",
                Description = "The Rhino ordinate dimension",
                Optional = true,
            },
            ZuiComponent.ParamRelevance.Binding),
            new ZuiComponent.ParamDefinition(new Param_Plane()
            {
                Name = "Plane",
                NickName = "P",
                Description = "The base plane from which the dimension is measured from.",
                Optional = true,
            },
            ZuiComponent.ParamRelevance.Primary),
            new ZuiComponent.ParamDefinition(new Param_Integer()
            {
                Name = "Direction",
                NickName = "D",
                Description = "Measurement Direction: " + "\r\n" +
                                        string.Format("{0:D}) Base Plane X-axis" + "\r\n", OrdinateDimension.MeasuredDirection.XAxis) +
                                        string.Format("{0:D}) Base Plane Y-axis" + "\r\n", OrdinateDimension.MeasuredDirection.YAxis),
                Optional = true,
            },
            ZuiComponent.ParamRelevance.Primary),
            new ZuiComponent.ParamDefinition(new Param_Point()
            {
                Name = "Feature Location",
                NickName = "Fl",
                Description = "The location of the dimensioned feature.",
                Optional = true,
            },
            ZuiComponent.ParamRelevance.Primary),
            new ZuiComponent.ParamDefinition(new Param_Point()
            {
                Name = "Dimension Location",
                NickName = "Dl",
                Description = "The location of the endpoint of the ordinate dimension leader",
                Optional = true,
            },
            ZuiComponent.ParamRelevance.Primary),
            new ZuiComponent.ParamDefinition(new Param_Number()
            {
                Name = "Offset 1",
                NickName = "K1",
                Description = "Offset distance to the first jog (ie. kink) in the leader",
                Optional = true,
            },
            ZuiComponent.ParamRelevance.Primary),
            new ZuiComponent.ParamDefinition(new Param_Number()
            {
                Name = "Offset 2",
                NickName = "K2",
                Description = "Offset distance to the second jog (ie. kink) in the leader",
                Optional = true,
            },
            ZuiComponent.ParamRelevance.Primary),
            new ZuiComponent.ParamDefinition(new Param_String()
            {
                Name = "Text Override",
                NickName = "T",
                Description = "Dimension text. If left empty the measured distance to the base point will be used.",
                Optional = true,
            },
            ZuiComponent.ParamRelevance.Secondary),
            new ZuiComponent.ParamDefinition(new Grasshopper.Rhinoceros.Annotations.Params.Param_ModelAnnotationStyle()
            {
                Name = "Style",
                NickName = "As",
                Description = "The annotation style.",
                Optional = true,
            },
            ZuiComponent.ParamRelevance.Primary),
            new ZuiComponent.ParamDefinition(new Grasshopper.Rhinoceros.Annotations.Params.Param_AnnotationTextSettings()
            {
                Name = "Text Settings",
                NickName = "Te",
                Description = "Text Settings",
                Optional = true,
            },
            ZuiComponent.ParamRelevance.Secondary),
            new ZuiComponent.ParamDefinition(new Grasshopper.Rhinoceros.Annotations.Params.Param_AnnotationUnitsSettings()
            {
                Name = "Units Settings",
                NickName = "Un",
                Description = "Units Settings",
                Optional = true,
            },
            ZuiComponent.ParamRelevance.Secondary),
            new ZuiComponent.ParamDefinition(new Grasshopper.Rhinoceros.Annotations.Params.Param_AnnotationToleranceSettings()
            {
                Name = "Tolerance Settings",
                NickName = "To",
                Description = "Tolerance Settings",
                Optional = true,
            },
            ZuiComponent.ParamRelevance.Secondary),
        };


        /// <summary>
        /// Output definitions that mirror the inputs one to one. SolveInstance sets them with an
        /// incrementing index, so reordering this array without reordering the TrySetData calls
        /// would send values to the wrong outputs.
        /// </summary>
        private static readonly ZuiComponent.ParamDefinition[] outputs = new ZuiComponent.ParamDefinition[]
        {
            new ZuiComponent.ParamDefinition(new Param_OrdinateDimension()
            {
                Name = "Ordinate Dimension",
                NickName = "O",
                Description = "The Rhino ordinate dimension",
            },
            ZuiComponent.ParamRelevance.Binding),
            new ZuiComponent.ParamDefinition(new Param_Plane()
            {
                Name = "Plane",
                NickName = "P",
                Description = "The base plane from which the dimension is measured from.",
                Hidden = true,
            },
            ZuiComponent.ParamRelevance.Primary),
            new ZuiComponent.ParamDefinition(new Param_Integer()
            {
                Name = "Direction",
                NickName = "D",
                Description = "Measurement Direction: " + "\r\n" +
                                        string.Format("{0:D}) Base Plane X-axis" + "\r\n", OrdinateDimension.MeasuredDirection.XAxis) +
                                        string.Format("{0:D}) Base Plane Y-axis" + "\r\n", OrdinateDimension.MeasuredDirection.YAxis),
            },
            ZuiComponent.ParamRelevance.Primary),
            new ZuiComponent.ParamDefinition(new Param_Point()
            {
                Name = "Feature Location",
                NickName = "Fl",
                Description = "The location of the dimensioned feature.",
                Optional = true,
                Hidden = true
            },
            ZuiComponent.ParamRelevance.Primary),
            new ZuiComponent.ParamDefinition(new Param_Point()
            {
                Name = "Dimension Location",
                NickName = "Dl",
                Description = "The location of the endpoint of the ordinate dimension leader",
                Hidden = true
            },
            ZuiComponent.ParamRelevance.Primary),
            new ZuiComponent.ParamDefinition(new Param_Number()
            {
                Name = "Offset 1",
                NickName = "K1",
                Description = "Offset distance to the first jog (ie. kink) in the leader",
            },
            ZuiComponent.ParamRelevance.Primary),
            new ZuiComponent.ParamDefinition(new Param_Number()
            {
                Name = "Offset 2",
                NickName = "K2",
                Description = "Offset distance to the second jog (ie. kink) in the leader",
            },
            ZuiComponent.ParamRelevance.Primary),
            new ZuiComponent.ParamDefinition(new Param_String()
            {
                Name = "Text Override",
                NickName = "T",
                Description = "Dimension text. If left empty the measured distance to the base point will be used.",
            },
            ZuiComponent.ParamRelevance.Secondary),
            new ZuiComponent.ParamDefinition(new Grasshopper.Rhinoceros.Annotations.Params.Param_ModelAnnotationStyle()
            {
                Name = "Style",
                NickName = "As",
                Description = "The annotation style.",
            },
            ZuiComponent.ParamRelevance.Primary),
            new ZuiComponent.ParamDefinition(new Grasshopper.Rhinoceros.Annotations.Params.Param_AnnotationTextSettings()
            {
                Name = "Text Settings",
                NickName = "Te",
                Description = "Text Settings",
            },
            ZuiComponent.ParamRelevance.Secondary),
            new ZuiComponent.ParamDefinition(new Grasshopper.Rhinoceros.Annotations.Params.Param_AnnotationUnitsSettings()
            {
                Name = "Units Settings",
                NickName = "Un",
                Description = "Units Settings",
            },
            ZuiComponent.ParamRelevance.Secondary),
            new ZuiComponent.ParamDefinition(new Grasshopper.Rhinoceros.Annotations.Params.Param_AnnotationToleranceSettings()
            {
                Name = "Tolerance Settings",
                NickName = "To",
                Description = "Tolerance Settings",
            },
            ZuiComponent.ParamRelevance.Secondary),
        };

        #endregion

        /// <summary>
        /// Shows the component in the primary group, but only in the obscure (hidden by default)
        /// part of the toolbar.
        /// </summary>
        public override GH_Exposure Exposure => GH_Exposure.primary | GH_Exposure.obscure;

        /// <summary>
        /// Grasshopper identifies this component type by this GUID, so it has to stay fixed for
        /// existing definitions to keep loading it.
        /// </summary>
        public override Guid ComponentGuid => new Guid("{ffc6bd57-414f-49e6-999e-4c94ec8fa69f}");

        /// <summary>
		/// Constructs a new instance.
		/// </summary>
		public Component_OrdinateDimension()
          : base("Ordinate Dimension", "DimOrdinate", "Ordinate Dimension", ModuleOptions.ComponentsCategory, "Annotations")
        { }

        /// <summary>
        /// Icon is loaded by resource name from an SVG.
        /// </summary>
        protected override Bitmap Icon => BitmapExtension.LoadSVG("OrdinateDimension");

        #region ZuiComponent Members

        /// <summary>
        /// Returns the shared static array rather than a copy, so every instance sees the same
        /// definitions.
        /// </summary>
        protected override ZuiComponent.ParamDefinition[] Inputs => inputs;

        protected override ZuiComponent.ParamDefinition[] Outputs => outputs;

        /// <summary>
        /// If only the dimension input is supplied, it passes through unchanged. Otherwise a
        /// dimension is assembled from the supplied values, the incoming dimension and defaults, in
        /// that order of precedence.
        /// </summary>
        protected override void SolveInstance(IGH_DataAccess DA)
        {
            // Cursor into the inputs array. Each read below advances it, so the variable types
            // follow the array order.
            int inputIndex = 0;

            GH_OrdinateDimension dimension;
            // A failed read stops the whole solve without setting any output. The same applies to
            // every input below.
            if (!TryGetData(DA, inputs[inputIndex++].Param.Name, out dimension)) { return; }

            Plane? plane;
            if (!TryGetData(DA, inputs[inputIndex++].Param.Name, out plane)) { return; }

            // The integer input is read as the MeasuredDirection enum, and stays null when not
            // supplied.
            OrdinateDimension.MeasuredDirection? measuredDirection;
            if (!TryGetData(DA, inputs[inputIndex++].Param.Name, out measuredDirection)) { return; }

            Point3d? featureLocation;
            if (!TryGetData(DA, inputs[inputIndex++].Param.Name, out featureLocation)) { return; }

            Point3d? dimensionLocation;
            if (!TryGetData(DA, inputs[inputIndex++].Param.Name, out dimensionLocation)) { return; }

            // kX and kY are the first and second kink offsets of the leader (Offset 1 and Offset
            // 2), not X and Y coordinates.
            double? kX;
            if (!TryGetData(DA, inputs[inputIndex++].Param.Name, out kX)) { return; }

            double? kY;
            if (!TryGetData(DA, inputs[inputIndex++].Param.Name, out kY)) { return; }

            string text;
            if (!TryGetData(DA, inputs[inputIndex++].Param.Name, out text)) { return; }

            ModelAnnotationStyle style;
            if (!TryGetData(DA, inputs[inputIndex++].Param.Name, out style)) { return; }

            AnnotationTextSettings textSettings;
            if (!TryGetData(DA, inputs[inputIndex++].Param.Name, out textSettings)) { return; }

            AnnotationUnitsSettings unitsSettings;
            if (!TryGetData(DA, inputs[inputIndex++].Param.Name, out unitsSettings)) { return; }

            AnnotationToleranceSettings toleranceSettings;
            if (!TryGetData(DA, inputs[inputIndex++].Param.Name, out toleranceSettings)) { return; }

            // Rebuild only when at least one editing input has a value. With just a dimension, or
            // with nothing, the code skips ahead to the output stage.
            if (AnyHasValue(plane, measuredDirection, featureLocation, dimensionLocation, kX, kY, text, style, textSettings, unitsSettings, toleranceSettings))
            {
                // Works on a shallow duplicate so that the incoming dimension is not altered. A
                // new, empty dimension is used when there is no input dimension or the duplicate
                // is not an OrdinateDimension.
                OrdinateDimension ordinateDimension = dimension?.Value?.DuplicateShallow() as OrdinateDimension ?? new OrdinateDimension();

                // Plane falls back first to the incoming dimension's plane, then to World XY.
                if (plane is null) { plane = dimension?.Value?.Plane ?? Plane.WorldXY; }
                // Direction falls back first to the incoming dimension's direction, then to the X
                // axis.
                if (measuredDirection is null) { measuredDirection = dimension?.Value?.Direction ?? OrdinateDimension.MeasuredDirection.XAxis; }

                if (featureLocation is null)
                {
                    // DefPoint is stored as 2D coordinates in the dimension's plane, so PointAt
                    // turns it into a world point. Without an input dimension the null-conditional
                    // leaves featureLocation null.
                    featureLocation = dimension?.Value?.Plane.PointAt(dimension.Value.DefPoint.X, dimension.Value.DefPoint.Y);
                    if(!featureLocation.HasValue) { featureLocation = null; }
                }
                if (dimensionLocation is null)
                {
                    // LeaderPoint is converted the same way, from plane coordinates to a world
                    // point.
                    dimensionLocation = dimension?.Value?.Plane.PointAt(dimension.Value.LeaderPoint.X, dimension.Value.LeaderPoint.Y);
                    if (!dimensionLocation.HasValue) { dimensionLocation = null; }
                }

                // Only the feature location is known, so the leader end is placed on the measured
                // axis. On World XY with feature (3,5,0), X direction gives u=3, v=5, then v=0,
                // giving (3,0,0). Y direction gives (0,5,0).
                if (featureLocation.HasValue && dimensionLocation is null)
                {
                    if (plane.Value.ClosestParameter(featureLocation.Value, out double u, out double v))
                    {
                        switch (measuredDirection)
                        {
                            case OrdinateDimension.MeasuredDirection.XAxis:

                                v = 0.0;
                                break;

                            case OrdinateDimension.MeasuredDirection.YAxis:

                                u = 0.0;
                                break;
                        }
                        dimensionLocation = plane.Value.PointAt(u, v);
                    }
                    else
                    {
                        // If the point cannot be parameterised on the plane, the leader end falls
                        // back to the feature point itself.
                        dimensionLocation = featureLocation;
                    }
                }
                else if (featureLocation is null && dimensionLocation.HasValue)
                {
                    // Mirror case: only the leader end is known, so the feature point is placed by
                    // projecting the leader end onto the measured axis in the same way.
                    if (plane.Value.ClosestParameter(dimensionLocation.Value, out double u, out double v))
                    {
                        switch (measuredDirection)
                        {
                            case OrdinateDimension.MeasuredDirection.XAxis:

                                v = 0.0;
                                break;

                            case OrdinateDimension.MeasuredDirection.YAxis:

                                u = 0.0;
                                break;
                        }
                        featureLocation = plane.Value.PointAt(u, v);
                    }
                    else
                    {
                        featureLocation = dimensionLocation;
                    }
                }
                else if (featureLocation is null && dimensionLocation is null)
                {
                    // Neither point is known, so both sit at the plane origin and the dimension
                    // measures zero.
                    featureLocation = plane.Value.Origin;
                    dimensionLocation = featureLocation;
                }

                // Each kink offset falls back to the incoming dimension's value, then to 0.
                kX = kX ?? dimension?.Value?.KinkOffset1 ?? 0.0;
                kY = kY ?? dimension?.Value?.KinkOffset2 ?? 0.0;

                // The plane origin is always passed as the base point, so ordinates are measured
                // from the origin of the chosen plane. All three points are world coordinates.
                ordinateDimension.AdjustFromPoints(plane.Value, measuredDirection.Value, plane.Value.Origin, featureLocation.Value, dimensionLocation.Value, kX.Value, kY.Value);

                // Starts from the incoming dimension's overrides. These are kept unchanged when no
                // settings input is given.
                ModelAnnotationStyle overrides = dimension?.Overrides;

                // Merges only when at least one settings input is present. The existing overrides
                // are converted to editable attributes, or fresh attributes are created.
                if(AnyHasValue(textSettings, unitsSettings, toleranceSettings))
                {
                    ModelAnnotationStyle.Attributes properties = overrides?.ToAttributes() ?? new ModelAnnotationStyle.Attributes();

                    // Each supplied settings group replaces only its own part. The groups that
                    // were not supplied keep their previous override values.
                    if (!(textSettings is null)) { properties.TextSettings = textSettings; }
                    if (!(unitsSettings is null)) { properties.UnitsSettings = unitsSettings; }
                    if (!(toleranceSettings is null)) { properties.ToleranceSettings = toleranceSettings; }

                    // The merged attributes become the overrides applied to the new wrapper.
                    overrides = properties;
                }

                // On the right-hand side, dimension still refers to the input, so a missing style
                // input inherits the input dimension's style.
                dimension = new GH_OrdinateDimension(ordinateDimension, style ?? dimension?.Style);
                // Overrides are assigned only when some exist, so a dimension without overrides
                // keeps the wrapper's default.
                if (!(overrides is null)) { dimension.Overrides = overrides; }
                // A null text leaves the text untouched. A non-null text, including an empty one,
                // is assigned.
                if (!(text is null)) { dimension.PlainText = text; }
                // Re-applies wrapping after the text may have changed, so that wrapped text is
                // laid out again for the new content.
                if (dimension?.Value?.TextIsWrapped == true) { dimension.Value.WrapText(); }
            }

            // dimension is null only when no input at all was given. In that case no outputs are
            // set.
            if (!(dimension is null))
            {
                // Cursor into the outputs array. Each TrySetData below must follow the array
                // order.
                int outputIndex = 0;
                // Values are passed as lambdas, so each one is computed only when TrySetData calls
                // it.
                TrySetData(DA, outputs[outputIndex++].Param.Name, () => dimension);
                TrySetData(DA, outputs[outputIndex++].Param.Name, () => dimension.Value.Plane);
                TrySetData(DA, outputs[outputIndex++].Param.Name, () => dimension.Value.Direction);
                // Converts the plane-space DefPoint and LeaderPoint back to world points, which is
                // the inverse of the reads used for the fallbacks above.
                TrySetData(DA, outputs[outputIndex++].Param.Name, () => dimension.Value.Plane.PointAt(dimension.Value.DefPoint.X, dimension.Value.DefPoint.Y));
                TrySetData(DA, outputs[outputIndex++].Param.Name, () => dimension.Value.Plane.PointAt(dimension.Value.LeaderPoint.X, dimension.Value.LeaderPoint.Y));
                TrySetData(DA, outputs[outputIndex++].Param.Name, () => dimension.Value.KinkOffset1);
                TrySetData(DA, outputs[outputIndex++].Param.Name, () => dimension.Value.KinkOffset2);
                TrySetData(DA, outputs[outputIndex++].Param.Name, () => dimension.PlainText);
                TrySetData(DA, outputs[outputIndex++].Param.Name, () => dimension.Style);
                // With no overrides, the three settings outputs receive null.
                TrySetData(DA, outputs[outputIndex++].Param.Name, () => dimension.Overrides?.TextSettings);
                TrySetData(DA, outputs[outputIndex++].Param.Name, () => dimension.Overrides?.UnitsSettings);
                TrySetData(DA, outputs[outputIndex++].Param.Name, () => dimension.Overrides?.ToleranceSettings);
            }
        }
        #endregion
    }
}
