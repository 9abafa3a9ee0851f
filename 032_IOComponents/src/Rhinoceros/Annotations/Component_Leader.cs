/*
 * Builds or edits a Rhino leader annotation from optional inputs and outputs the finished leader
 * along with its parts. The static constructor fills the shared input and output definition arrays
 * once. SolveInstance reads the inputs in the same order as those arrays. When any input besides
 * the leader is set, it takes a plane from the leader, the plane input or a fit to the curve, and
 * turns the curve into leader points with TryGetPoints. It then layers the style, setting
 * overrides and text on a copy. With only a leader given, that leader passes straight through to
 * the outputs.
 */
using System;
using System.Drawing;
using System.Linq;
using Grasshopper.Kernel;
using Grasshopper.Kernel.Parameters;
using Grasshopper.Kernel.Types;
using Grasshopper.Rhinoceros.Annotations;
using Grasshopper.Rhinoceros.Annotations.Params;
using LeaderCurveStyle = Rhino.DocObjects.DimensionStyle.LeaderCurveStyle;
using Rhino.Geometry;

namespace IOComponents.Rhinoceros.Annotations
{
    /// <summary>
    /// The basic <see cref="Leader"/> component implementation.
    /// </summary>
    public sealed class Component_Leader : Component_Annotation
    {
        /// <summary>
        /// Shared by every instance; SolveInstance reads these entries by position, so their order
        /// must match the order of the TryGetData calls.
        /// </summary>
        private static readonly ParamDefinition[] inputs;
        /// <summary>
        /// Read by position in the output block of SolveInstance, so reordering entries changes
        /// which value lands on which output.
        /// </summary>
        private static readonly ParamDefinition[] outputs;

        public override GH_Exposure Exposure => GH_Exposure.primary | GH_Exposure.obscure;
        /// <summary>
        /// Grasshopper uses this GUID to identify the component type in saved definitions, so it
        /// must stay fixed.
        /// </summary>
        public override Guid ComponentGuid => new Guid("{c9b4ad52-1e01-4317-bbde-3ababcc31bea}");

        protected override Bitmap Icon => BitmapExtension.LoadSVG($"LeaderAttribute");

        public Component_Leader()
          : base("Leader", "Leader", "Leader", ModuleOptions.ComponentsCategory, "Annotations") { }

        protected override ParamDefinition[] Inputs => inputs;
        protected override ParamDefinition[] Outputs => outputs;

        /// <summary>
        /// Returns Straight with polyline vertices, Arc with cubic control points, or None with
        /// points set to null when the curve is null or yields fewer than two points.
        /// </summary>
        private LeaderCurveStyle TryGetPoints(Curve curve, out Point3d[] points)
        {
            if (curve?.IsPolyline() is true)
            {
                // Tolerances come from the document, and 0.1 is passed as the minimum segment
                // length. The vertices of the resulting polyline become the leader points.
                points = curve.ToPolyline(DocumentTolerance(), DocumentAngleTolerance(), 0.1d, 0d)?.ToPolyline().ToArray();
                if (points?.Length > 1)
                    return LeaderCurveStyle.Straight;
            }
            else if (curve is not null)
            {
                // A curve whose length is below zero tolerance becomes a two-point straight leader
                // from its start and end points.
                if (curve.IsShort(Rhino.RhinoMath.ZeroTolerance))
                {
                    points = new Point3d[] { curve.PointAtStart, curve.PointAtEnd };
                    return LeaderCurveStyle.Straight;
                }
                using (var nurbs = curve.ToNurbsCurve())
                {
                    // A cubic non-rational NURBS already has the control points wanted, so they are
                    // taken directly. Any other curve is refitted to degree 3 within document
                    // tolerance. If the fit fails, the curve counts as unusable.
                    if (nurbs.Degree == 3 && !nurbs.IsRational)
                    {
                        points = nurbs.Points.Select(pt => pt.Location).ToArray();
                    }
                    else
                    {
                        // A failed fit gives null, so points stay null and the method falls
                        // through to None.
                        if (curve.Fit(3, DocumentTolerance(), DocumentAngleTolerance()) is NurbsCurve fit)
                        {
                            points = fit.Points.Select(pt => pt.Location).ToArray();
                        }
                        else points = null;
                    }
                }
                // Curved input is reported as Arc, and the control points become the leader
                // points.
                if (points?.Length > 1)
                    return LeaderCurveStyle.Arc;
            }
            // Reached for a null curve, or when a polyline or fit produced fewer than two points.
            points = null;
            return LeaderCurveStyle.None;
        }

        protected override void SolveInstance(IGH_DataAccess DA)
        {
            // Advanced after each read, so the reads follow the order of the inputs array.
            var inputIndex = 0;

            // When any TryGetData call reports failure, the solve stops with no outputs set.
            if (!TryGetData(DA, inputs[inputIndex++].Param.Name, out GH_Leader leader))
                return;

            if (!TryGetData(DA, inputs[inputIndex++].Param.Name, out Plane? plane))
                return;

            if (!TryGetData(DA, inputs[inputIndex++].Param.Name, out Curve curve))
                return;

            if (!TryGetData(DA, inputs[inputIndex++].Param.Name, out string text))
                return;

            if (!TryGetData(DA, inputs[inputIndex++].Param.Name, out ModelAnnotationStyle style))
                return;

            if (!TryGetData(DA, inputs[inputIndex++].Param.Name, out AnnotationTextSettings textSettings))
                return;

            if (!TryGetData(DA, inputs[inputIndex++].Param.Name, out AnnotationArrowSettings arrowSettings))
                return;

            if (!TryGetData(DA, inputs[inputIndex++].Param.Name, out AnnotationLeaderSettings leaderSettings))
                return;

            // The leader input is left out here. With only a leader supplied, this block is
            // skipped and the leader is output unchanged.
            if (AnyHasValue(curve, text, plane, style, textSettings, arrowSettings, leaderSettings))
            {
                var pl = Plane.WorldXY;
                Point3d[] polyline = null;
                LeaderCurveStyle leaderCurveStyle = LeaderCurveStyle.None;

                // With neither a leader nor a plane to supply one, the plane is derived from the
                // curve points.
                if (leader?.Value is null && !plane.HasValue)
                {
                    leaderCurveStyle = TryGetPoints(curve, out polyline);

                    if (leaderCurveStyle != LeaderCurveStyle.None)
                    {
                        // Fits a plane through all the points, then orients it by the last
                        // segment. Example: points (0,0,0), (5,0,0), (5,5,0) give dir (0,5,0), so
                        // the X axis follows the final segment toward the text end.
                        Plane.FitPlaneToPoints(polyline, out pl);

                        // The last two points are projected onto the fitted plane so that dir lies
                        // in that plane.
                        var last = pl.ClosestPoint(polyline[polyline.Length - 1]);
                        var prev = pl.ClosestPoint(polyline[polyline.Length - 2]);

                        var dir = last - prev;

                        // The Y axis is dir crossed with the fitted normal, which keeps it in the
                        // fitted plane and perpendicular to dir.
                        pl = new Plane(pl.Origin, dir, Vector3d.CrossProduct(dir, pl.ZAxis));
                    }
                }
                else
                {
                    if (leader?.Value is not null)
                    {
                        // An existing leader supplies a plane first.
                        pl = leader.Value.Plane;
                    }

                    if (plane.HasValue)
                    {
                        // Assigned after the leader's plane, so an explicit plane input wins.
                        pl = plane.Value;
                    }

                    if (curve is not null)
                    {
                        // The curve is flattened onto the chosen plane. If projection returns
                        // null, the original curve is used.
                        curve = Curve.ProjectToPlane(curve, pl) ?? curve;
                        leaderCurveStyle = TryGetPoints(curve, out polyline);
                    }
                }

                // Works on a shallow duplicate so the incoming leader's geometry object is not
                // edited in place. Without a leader, a new one is started.
                var value = leader?.Value?.DuplicateShallow() as Leader ?? new Leader();
                value.Plane = pl;

                if (polyline is not null && leaderCurveStyle != LeaderCurveStyle.None)
                {
                    // Keeps the axes but moves the origin to the first leader point, so the plane
                    // sits at the start of the curve.
                    value.Plane = new Plane(polyline[0], value.Plane.XAxis, value.Plane.YAxis);
                    value.Points3D = polyline;
                    value.LeaderCurveStyle = leaderCurveStyle;
                }
                else
                {
                    // With no new points, the existing points are read and assigned back through
                    // Points3D after the plane above has been set.
                    value.Points3D = value.Points3D;
                }

                // Starts from the incoming leader's overrides, so settings that are not supplied
                // here keep their earlier values.
                var overrides = leader?.Overrides;
                if (AnyHasValue(textSettings, arrowSettings, leaderSettings))
                {
                    // Only non-null settings replace entries. For example, supplying just Arrow
                    // Settings keeps any earlier text and leader overrides.
                    var attributes = overrides?.ToAttributes() ?? new ModelAnnotationStyle.Attributes();
                    if (textSettings is not null)
                    {
                        attributes.TextSettings = textSettings;
                    }
                    if (arrowSettings is not null)
                    {
                        attributes.ArrowSettings = arrowSettings;
                    }
                    if (leaderSettings is not null)
                    {
                        attributes.LeaderSettings = leaderSettings;
                    }
                    overrides = attributes;
                }

                // A supplied style wins. Otherwise the incoming leader's style is kept, or null
                // when there was no leader.
                leader = new GH_Leader(value, style ?? leader?.Style);
                if (overrides is not null)
                {
                    leader.Overrides = overrides;
                }
                if (text is not null)
                {
                    // Text is set after the style and overrides are attached to the new wrapper.
                    leader.PlainText = text;
                }
                // Wrapped text is wrapped again once the new text and settings are in place.
                if (leader?.Value?.TextIsWrapped is true)
                    leader.Value.WrapText();

                // The curve style can come unchanged from an incoming leader, so it is checked
                // against the defined values. An undefined value ends the solve with an error and
                // no outputs.
                if (!Enum.IsDefined(typeof(LeaderCurveStyle), leader.Value.LeaderCurveStyle))
                {
                    AddRuntimeMessage(GH_RuntimeMessageLevel.Error, string.Format("'{0}' is not a valid leader curve type value", (int)leader.Value.LeaderCurveStyle));
                    return;
                }
            }

            // Non-null either because a leader was supplied or because one was built above.
            if (leader is not null)
            {
                var outputIndex = 0;

                // Values are passed as lambdas and written in the order of the outputs array.
                // Settings outputs give null when the leader has no overrides.
                TrySetData(DA, outputs[outputIndex++].Param.Name, () => leader);
                TrySetData(DA, outputs[outputIndex++].Param.Name, () => leader.Value.Plane);
                TrySetData(DA, outputs[outputIndex++].Param.Name, () => leader.Value.Curve);
                TrySetData(DA, outputs[outputIndex++].Param.Name, () => leader.PlainText);
                TrySetData(DA, outputs[outputIndex++].Param.Name, () => leader.Style);
                TrySetData(DA, outputs[outputIndex++].Param.Name, () => leader.Overrides?.TextSettings);
                TrySetData(DA, outputs[outputIndex++].Param.Name, () => leader.Overrides?.ArrowSettings);
                TrySetData(DA, outputs[outputIndex++].Param.Name, () => leader.Overrides?.LeaderSettings);
            }
        }

        /// <summary>
        /// Runs once per type. Every input is optional, so any subset can drive the solve. The
        /// leader is the binding parameter, and the per-setting inputs are secondary.
        /// </summary>
        static Component_Leader()
        {
            inputs = new ParamDefinition[]
            {
                new ParamDefinition
                (
                    new Param_Leader
                    {
                        Name = "Leader",
                        NickName = "L",
                        Description = $"The Rhino leader",
                        Optional = true,
                    },
                    ParamRelevance.Binding
                ),
                new ParamDefinition
                (
                    new Param_Plane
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
                        NickName = "C",
                        Description = $"The curve used to convert into a leader",
                        Optional = true,
                    },
                    ParamRelevance.Primary
                ),
                new ParamDefinition
                (
                    new Param_String()
                    {
                        Name = "Text",
                        NickName = "T",
                        Description = $"The text used for the leader",
                        Optional = true,
                    },
                    ParamRelevance.Primary
                ),
                new ParamDefinition
                (
                    new Param_ModelAnnotationStyle()
                    {
                        Name = "Style",
                        NickName = "As",
                        Description = $"The annotation style.",
                        Optional = true,
                    },
                    ParamRelevance.Primary
                ),
                new ParamDefinition
                (
                    new Param_AnnotationTextSettings()
                    {
                        Name = "Text Settings",
                        NickName = "Te",
                        Description = $"Text Settings",
                        Optional = true,
                    },
                    ParamRelevance.Secondary
                ),
                new ParamDefinition
                (
                    new Param_AnnotationArrowSettings()
                    {
                        Name = "Arrow Settings",
                        NickName = "Ar",
                        Description = $"Arrow Settings",
                        Optional = true,
                    },
                    ParamRelevance.Secondary
                ),
                new ParamDefinition
                (
                    new Param_AnnotationLeaderSettings()
                    {
                        Name = "Leader Settings",
                        NickName = "Le",
                        Description = $"Leader Settings",
                        Optional = true,
                    },
                    ParamRelevance.Secondary
                ),
            };

            // Outputs mirror the inputs in name and order, so each part of the leader can be read
            // back or wired into another leader component.
            outputs = new ParamDefinition[]
            {
                new ParamDefinition
                (
                    new Param_Leader
                    {
                        Name = "Leader",
                        NickName = "L",
                        Description = $"The Rhino leader"
                    },
                    ParamRelevance.Binding
                ),
                new ParamDefinition
                (
                    new Param_Plane
                    {
                        Name = "Plane",
                        NickName = "P",
                        Description = $"Plane that this annotation lies on.",
                        Hidden = true
                    },
                    ParamRelevance.Primary
                ),
                new ParamDefinition
                (
                    new Param_Curve()
                    {
                        Name = "Curve",
                        NickName = "C",
                        Description = $"The curve used to convert into a leader",
                        Hidden = true
                    },
                    ParamRelevance.Primary
                ),
                new ParamDefinition
                (
                    new Param_String()
                    {
                        Name = "Text",
                        NickName = "T",
                        Description = $"The text used for the leader"
                    },
                    ParamRelevance.Primary
                ),
                new ParamDefinition
                (
                    new Param_ModelAnnotationStyle()
                    {
                        Name = "Style",
                        NickName = "As",
                        Description = $"The annotation style."
                    },
                    ParamRelevance.Primary
                ),
                new ParamDefinition
                (
                    new Param_AnnotationTextSettings()
                    {
                        Name = "Text Settings",
                        NickName = "Te",
                        Description = $"Text Settings"
                    },
                    ParamRelevance.Secondary
                ),
                new ParamDefinition
                (
                    new Param_AnnotationArrowSettings()
                    {
                        Name = "Arrow Settings",
                        NickName = "Ar",
                        Description = $"Arrow Settings"
                    },
                    ParamRelevance.Secondary
                ),
                new ParamDefinition
                (
                    new Param_AnnotationLeaderSettings()
                    {
                        Name = "Leader Settings",
                        NickName = "Le",
                        Description = $"Leader Settings"
                    },
                    ParamRelevance.Secondary
                ),
            };
        }
    }
}
