/*
 * Builds a Rhino angular dimension from a center point, two direction points and a point on the
 * dimension line, or edits an existing one. SolveInstance first reads an optional input dimension.
 * It fills any missing point from that dimension, or from the other points when none is given, and
 * derives a plane through the three points with a fallback for collinear or coincident points.
 * When no location point is given, it places one at the middle of an arc. The style settings
 * inputs are merged into the dimension's overrides, and the adjusted copy is written out with its
 * points, text and merged settings.
 */
using System;

using Grasshopper.Kernel;
using Grasshopper.Kernel.Parameters;

using Rhino.DocObjects;
using Rhino.Geometry;

using Grasshopper.Rhinoceros.Annotations;
using Grasshopper.Rhinoceros.Annotations.Params;

namespace IOComponents.ModelAttributes
{
    /// <summary>
    /// The inputs and outputs arrays share names and order. SolveInstance walks each array with a
    /// running index, so the order of its reads and writes must match the array order exactly;
    /// reordering an entry shifts every later mapping.
    /// </summary>
    public class Component_AngularDimensionFromPoints : ZuiComponent
    {
        /// <summary>
        /// Input parameter registration.
        /// </summary>
        private static readonly ParamDefinition[] inputs =
        {
            new ParamDefinition(new Param_AngularDimension
            {
                Name = "Angle Dimension",
                NickName = "A",
                Description = "The Rhino anglular dimension",
                Optional = true,
            }, ParamRelevance.Binding),
            new ParamDefinition(new Param_Point
            {
                Name = "Center",
                NickName = "C",
                Description = "Angle center point",
                Optional = true,
            }, ParamRelevance.Binding),
            new ParamDefinition(new Param_Point
            {
                Name = "Point A",
                NickName = "Pa",
                Description = "End of the first angle direction",
                Optional = true,
            }, ParamRelevance.Binding),
            new ParamDefinition(new Param_Point
            {
                Name = "Point B",
                NickName = "Pb",
                Description = "End of the second angle direction",
                Optional = true,
            }, ParamRelevance.Binding),
            new ParamDefinition(new Param_Point
            {
                Name = "Dimension Location",
                NickName = "Dl",
                Description = "A point on the dimension line.",
                Optional = true,
            }, ParamRelevance.Binding),
            new ParamDefinition(new Param_String
            {
                Name = "Text Override",
                NickName = "T",
                Description = "Dimension text. If left empty the length of the dimension will be used.",
                Optional = true,
            }, ParamRelevance.Secondary),
            new ParamDefinition(new Param_AnnotationTextSettings
            {
                Name = "Text Settings",
                NickName = "Ts",
                Description = "Text Settings",
                Optional = true
            }, ParamRelevance.Secondary),
            new ParamDefinition(new Param_AnnotationDimensionSettings
            {
                Name = "Dimension Settings",
                NickName = "Ds",
                Description = "Dimension Settings",
                Optional = true
            }, ParamRelevance.Secondary),
            new ParamDefinition(new Param_AnnotationArrowSettings
            {
                Name = "Arrow Settings",
                NickName = "As",
                Description = "Arrow Settings",
                Optional = true
            }, ParamRelevance.Secondary),
            new ParamDefinition(new Param_AnnotationUnitsSettings
            {
                Name = "Units Settings",
                NickName = "Us",
                Description = "Units Settings",
                Optional = true
            }, ParamRelevance.Secondary),
            new ParamDefinition(new Param_AnnotationToleranceSettings
            {
                Name = "Tolerance Settings",
                NickName = "Ts",
                Description = "Tolerance Settings",
                Optional = true
            }, ParamRelevance.Secondary),
        };
        /// <summary>
        /// Output parameter registration.
        /// </summary>
        private static readonly ParamDefinition[] outputs =
        {
            new ParamDefinition(new Param_AngularDimension
            {
                Name = "Angle Dimension",
                NickName = "A",
                Description = "The Rhino anglular dimension",
            }, ParamRelevance.Binding),
            new ParamDefinition(new Param_Point
            {
                Name = "Center",
                NickName = "C",
                Description = "Angle center point",
                Hidden = true,
            }, ParamRelevance.Binding),
            new ParamDefinition(new Param_Point
            {
                Name = "Point A",
                NickName = "Pa",
                Description = "End of the first angle direction",
                Hidden = true,
            }, ParamRelevance.Binding),
            new ParamDefinition(new Param_Point
            {
                Name = "Point B",
                NickName = "Pb",
                Description = "End of the second angle direction",
                Hidden = true,
            }, ParamRelevance.Binding),
            new ParamDefinition(new Param_Point
            {
                Name = "Dimension Location",
                NickName = "Dl",
                Description = "A point on the dimension line.",
                Hidden = true,
            }, ParamRelevance.Binding),
            new ParamDefinition(new Param_String
            {
                Name = "Text Override",
                NickName = "T",
                Description = "Dimension text. If left empty the length of the dimension will be used.",
            }, ParamRelevance.Secondary),
            new ParamDefinition(new Param_AnnotationTextSettings
            {
                Name = "Text Settings",
                NickName = "Ts",
                Description = "Text Settings",
            }, ParamRelevance.Secondary),
            new ParamDefinition(new Param_AnnotationDimensionSettings
            {
                Name = "Dimension Settings",
                NickName = "Ds",
                Description = "Dimension Settings",
            }, ParamRelevance.Secondary),
            new ParamDefinition(new Param_AnnotationArrowSettings
            {
                Name = "Arrow Settings",
                NickName = "As",
                Description = "Arrow Settings",
            }, ParamRelevance.Secondary),
            new ParamDefinition(new Param_AnnotationUnitsSettings
            {
                Name = "Units Settings",
                NickName = "Us",
                Description = "Units Settings",
            }, ParamRelevance.Secondary),
            new ParamDefinition(new Param_AnnotationToleranceSettings
            {
                Name = "Tolerance Settings",
                NickName = "Ts",
                Description = "Tolerance Settings",
            }, ParamRelevance.Secondary),
        };

        public override GH_Exposure Exposure => GH_Exposure.primary;
        /// <summary>
        /// Grasshopper identifies the component in saved definitions by this Guid, so it must stay
        /// fixed.
        /// </summary>
        public override Guid ComponentGuid => new Guid("{20a1c36b-4ee3-449f-a910-ef50b4adddf7}");

        protected override System.Drawing.Bitmap Icon => UIUtility.LoadSVG("AngleDimensionFromPoints");

        public Component_AngularDimensionFromPoints() : base("Angle Dimension (Points)", "Angle Dimension From Points","Angle Dimension", ModuleOptions.ComponentsCategory, "Annotations") { }

        /// <summary>
        /// Both properties hand the static arrays to the base class, so every instance shares the
        /// same parameter definitions.
        /// </summary>
        protected override ParamDefinition[] Inputs => inputs;
        protected override ParamDefinition[] Outputs => outputs;

        /// <summary>
        /// Returns a vector perpendicular to value, scaled rather than unit length. A value shorter
        /// than tolerance gives zero. A value along Z, such as (0,0,2), takes the first branch and
        /// gives (2,0,0). Any other value, such as (1,2,3), gives (-2,1,0); its dot product with
        /// the input is -2+2+0=0.
        /// </summary>
        public static Vector3d PerpVector(Vector3d value, double tolerance = 1.0E-09)
        {
            double num = value.Length;
            if (num < tolerance)
            {
                return Vector3d.Zero;
            }
            Vector3d unitVector = value / num;
            if (Vector3d.Zero.EpsilonEquals(new Vector3d(unitVector.X, unitVector.Y, 0.0), tolerance))
            {
                return new Vector3d(value.Z, 0.0, -value.X);
            }
            return new Vector3d(-value.Y, value.X, 0.0);
        }
        /// <summary>
        /// Any point left unset is filled from the input dimension or from the other points. The
        /// three points then fix the plane, and the plane fixes the default dimension line
        /// location.
        /// </summary>
        protected override void SolveInstance(IGH_DataAccess DA)
        {
            var pidx = 0;

            // When this read reports failure the solve ends with no outputs. Later code still
            // guards against a null dimension, so success here does not mean one was supplied.
            if (!TryGetData(DA, inputs[pidx++].Param.Name, out GH_AngularDimension initialDimension))
            {
                return;
            }

            // The results of these reads are ignored. An absent value stays null and is filled
            // further down.
            TryGetData(DA, inputs[pidx++].Param.Name, out Point3d? center);
            TryGetData(DA, inputs[pidx++].Param.Name, out Point3d? pa);
            TryGetData(DA, inputs[pidx++].Param.Name, out Point3d? pb);
            TryGetData(DA, inputs[pidx++].Param.Name, out Point3d? dl);
            TryGetData(DA, inputs[pidx++].Param.Name, out string text);
            TryGetData(DA, inputs[pidx++].Param.Name, out GH_AnnotationTextSettings ghTextSettings);
            TryGetData(DA, inputs[pidx++].Param.Name, out GH_AnnotationDimensionSettings ghDimSettings);
            TryGetData(DA, inputs[pidx++].Param.Name, out GH_AnnotationArrowSettings ghArrowSettings);
            TryGetData(DA, inputs[pidx++].Param.Name, out GH_AnnotationUnitsSettings ghUnitSettings);
            TryGetData(DA, inputs[pidx++].Param.Name, out GH_AnnotationToleranceSettings ghTolSettings);

            // dimOverrides is null when no dimension came in. It is passed by ref through each
            // settings object, so each call receives what the previous ones produced.
            var dimOverrides = initialDimension?.GetOverrides();

            ghTextSettings?.GetDimensionStyle(ref dimOverrides);
            ghDimSettings?.GetDimensionStyle(ref dimOverrides);
            ghArrowSettings?.GetDimensionStyle(ref dimOverrides);
            ghUnitSettings?.GetDimensionStyle(ref dimOverrides);
            ghTolSettings?.GetDimensionStyle(ref dimOverrides);

            // The input is duplicated so that adjusting it never changes the upstream dimension.
            // The as cast yields null when the value is not an angular dimension.
            AngularDimension dimension = (initialDimension?.Value?.Duplicate()) as AngularDimension;

            if (dimension == null)
            {
                // A placeholder with a radius of double.Epsilon, a 0.0001 radian sweep in WorldXY
                // and the dimension line at the plane origin. Its plane and center only supply
                // defaults for the steps below.
                dimension = new AngularDimension(new Arc(new Circle(Plane.WorldXY, double.Epsilon), 0.0001), 0)
                {
                    DimlinePoint = Point2d.Origin,
                };
            }

            // CenterPoint is in the dimension plane's 2D coordinates, so it is mapped back to
            // world space through that plane.
            if (!center.HasValue) center = dimension.Plane.PointAt(dimension.CenterPoint.X, dimension.CenterPoint.Y);
            // An existing dimension supplies its own arrow points. Without one, a missing point
            // copies the other point, or else the center, which is always set by now.
            if (!pa.HasValue) pa = initialDimension?.Value == null
                    ? (pb.HasValue
                        ? pb.Value
                        : (center.HasValue ? center.Value : dimension.Plane.PointAt(1, 0)))
                    : dimension.Plane.PointAt(dimension.ArrowPoint1.X, dimension.ArrowPoint1.Y);
            // With no input dimension and only Pa given, pb becomes a copy of pa. The three points
            // are then collinear and the plane falls through to the fallbacks below.
            if (!pb.HasValue) pb = initialDimension?.Value == null
                    ? (pa.HasValue
                        ? pa.Value
                        : (center.HasValue ? center.Value : dimension.Plane.PointAt(1, 0)))
                    : dimension.Plane.PointAt(dimension.ArrowPoint2.X, dimension.ArrowPoint2.Y);

            // The center becomes the plane origin and pa lies on its X axis. The plane is invalid
            // when the points are coincident or collinear.
            Plane plane = Plane.CreateFromPoints(center.Value, pa.Value, pb.Value);

            if (plane.IsValid)
            {
                // The plane is oriented so that its normal faces +Z, or +Y when the plane is
                // almost vertical. Negating YAxis flips the normal. For example, pa (1,0,0) and pb
                // (0,-1,0) about the origin give a -Z normal, which this branch turns to +Z.
                if (Math.Abs(plane.Normal.Z) < 2.3283064365386963E-10)
                {
                    plane = new Plane(plane.Origin, plane.XAxis, (plane.Normal.Y < 0.0) ? (-plane.YAxis) : plane.YAxis);
                }
                else if (plane.Normal.Z < 0.0)
                {
                    plane = new Plane(plane.Origin, plane.XAxis, -plane.YAxis);
                }
            }
            else if (!(pa.Value - center.Value).IsTiny())
            {
                // For collinear points, X runs toward pa and Y comes from PerpVector. For example,
                // center (0,0,0), pa (2,0,0) and pb (-3,0,0) give X (2,0,0) and Y (0,2,0).
                plane = new Plane(center.Value, pa.Value - center.Value, PerpVector(pa.Value - center.Value));
            }
            else if (!(pb.Value - center.Value).IsTiny())
            {
                plane = new Plane(center.Value, pb.Value - center.Value, PerpVector(pb.Value - center.Value));
            }
            else
            {
                // All three points coincide, so a world-aligned plane at the center is used and
                // also stored on the dimension.
                plane = new Plane(center.Value, Vector3d.XAxis, Vector3d.YAxis);
                dimension.Plane = plane;
            }

            if (!dl.HasValue)
            {
                // The radius is the larger of the two point distances from the center.
                double d = Math.Max(pa.Value.DistanceTo(center.Value), pb.Value.DistanceTo(center.Value));

                plane.ClosestParameter(pa.Value, out double xa, out double ya);
                plane.ClosestParameter(pb.Value, out double xb, out double yb);
                // Atan2 of each point's plane coordinates gives its angle. pa always measures 0
                // because it lies on the X axis.
                var ia = new Interval(Math.Atan2(ya, xa), Math.Atan2(yb, xb));
                // When the end angle is below the start, a full turn is added so the interval runs
                // counterclockwise from pa to pb. In the example above, pb sits at -π/2 in the
                // flipped plane, so the interval becomes 0 to 3π/2 and the arc takes the long way
                // round.
                ia = new Interval(ia.T0, (ia.T1 < ia.T0) ? (6.2831853071795862 + ia.T1) : ia.T1);

                Arc arcToUse = new Arc(new Circle(plane, d), ia);

                // The arc midpoint is at half the sweep, for example 135° for the 0 to 3π/2 arc,
                // at radius d.
                dl = arcToUse.MidPoint;
            }

            // When the plane is invalid, the dimension's existing plane is used instead.
            dimension.AdjustFromPoints(plane.IsValid ? plane : dimension.Plane, center.Value, pa.Value, pb.Value, dl.Value);

            var m_dimension = new GH_AngularDimension(dimension);
            // This applies the merged overrides, which may be null when no dimension or settings
            // came in.
            m_dimension.SetOverrides(dimOverrides);

            // True only when the input dimension used a background mask. A newly built
            // dimension gets false.
            m_dimension.Value.MaskUsesViewportColor = (initialDimension?.Value?.MaskColorSource == DimensionStyle.MaskType.BackgroundColor);

            // A text input replaces the input dimension's user text. When both are null, the text
            // stays null.
            m_dimension.Value.PlainText = (text ?? initialDimension?.Value?.PlainUserText);
            // Wrapping is carried over only when an input dimension had wrapped text.
            if (initialDimension?.Value?.TextIsWrapped == true)
            {
                m_dimension.Value.WrapText();
            }

            var oidx = 0;

            TrySetData(DA, outputs[oidx++].Param.Name, () => m_dimension);
            // The points are read back from the adjusted dimension rather than echoed from the
            // inputs, so derived defaults such as a computed location show up here.
            TrySetData(DA, outputs[oidx++].Param.Name, () => m_dimension.Arc.Center);
            TrySetData(DA, outputs[oidx++].Param.Name, () => m_dimension.Line1.From);
            TrySetData(DA, outputs[oidx++].Param.Name, () => m_dimension.Line2.From);
            TrySetData(DA, outputs[oidx++].Param.Name, () => m_dimension.DimlinePoint);
            TrySetData(DA, outputs[oidx++].Param.Name, () => m_dimension?.Value?.PlainUserText);
            // The settings outputs are rebuilt from the merged overrides. They therefore show the
            // input dimension's style combined with all five settings inputs.
            TrySetData(DA, outputs[oidx++].Param.Name, () => GH_AnnotationTextSettings.Attributes.From(dimOverrides));
            TrySetData(DA, outputs[oidx++].Param.Name, () => GH_AnnotationDimensionSettings.Attributes.From(dimOverrides));
            TrySetData(DA, outputs[oidx++].Param.Name, () => GH_AnnotationArrowSettings.Attributes.From(dimOverrides));
            TrySetData(DA, outputs[oidx++].Param.Name, () => GH_AnnotationUnitsSettings.Attributes.From(dimOverrides));
            TrySetData(DA, outputs[oidx++].Param.Name, () => GH_AnnotationToleranceSettings.Attributes.From(dimOverrides));
        }
    }
}
