/*
 * Builds or edits a Rhino angular dimension from two lines and an optional point on the dimension
 * arc, as a Grasshopper component. SolveInstance reads the inputs by parameter name, in the order
 * of the inputs array. It starts from a shallow copy of an incoming dimension, or from a tiny
 * placeholder. It then fits a plane, finds the vertex where the lines meet and places the
 * dimension, guessing an arc point when none is given. Style overrides from the incoming dimension
 * are layered with the optional settings inputs and sent to the outputs with the rebuilt geometry.
 */
using Grasshopper.Kernel;
using Grasshopper.Kernel.Parameters;
using Grasshopper.Kernel.Types;
using Grasshopper.Rhinoceros.Annotations;
using Grasshopper.Rhinoceros.Annotations.Params;
using Rhino;
using Rhino.DocObjects;
using Rhino.Geometry;
using System;
using System.Drawing;

namespace IOComponents.ModelAttributes
{
    public class Component_AngularDimensionFromLines : ZuiComponent
    {
        /// <summary>
        /// SolveInstance reads these by each Param.Name and steps through them with a running
        /// index, so the order here must match its sequence of TryGetData calls. Every entry is
        /// optional so that an incoming dimension can supply whatever is left unset.
        /// </summary>
        private static readonly ParamDefinition[] inputs = new ParamDefinition[]
        {
            new ParamDefinition(new Param_AngularDimension { Name = "Angle Dimension", NickName = "A", Description = "The Rhino anglular dimension", Optional = true}, ParamRelevance.Binding),
            new ParamDefinition(new Param_Line { Name = "Line A", NickName = "La", Description = "The line which defines the direction of the first leg of the angle.", Optional =  true}, ParamRelevance.Binding),
            new ParamDefinition(new Param_Line { Name = "Line B", NickName = "Lb", Description = "The line which defines the direction of the second leg of the angle.", Optional =  true}, ParamRelevance.Binding),
            new ParamDefinition(new Param_Point { Name = "Dimension Location", NickName = "Dl", Description = "A point on the dimension line.", Optional =  true}, ParamRelevance.Binding),
            new ParamDefinition(new Param_String { Name = "Text Override", NickName = "T", Description = "Dimension text. If left empty the length of the dimension will be used.", Optional =  true}, ParamRelevance.Secondary),
            new ParamDefinition(new Param_AnnotationTextSettings { Name = "Text Settings", NickName = "Ts", Description = "Text Settings", Optional = true}, ParamRelevance.Secondary),
            new ParamDefinition(new Param_AnnotationDimensionSettings { Name = "Dimension Settings", NickName = "Ds", Description = "Dimension Settings", Optional = true}, ParamRelevance.Secondary),
            new ParamDefinition(new Param_AnnotationArrowSettings { Name = "Arrow Settings", NickName = "As", Description = "Arrow Settings", Optional = true}, ParamRelevance.Secondary),
            new ParamDefinition(new Param_AnnotationUnitsSettings { Name = "Units Settings", NickName = "Us", Description = "Units Settings", Optional = true}, ParamRelevance.Secondary),
            new ParamDefinition(new Param_AnnotationToleranceSettings { Name = "Tolerance Settings", NickName = "Ts", Description = "Tolerance Settings", Optional = true}, ParamRelevance.Secondary),
        };

        /// <summary>
        /// These mirror the inputs one for one, and SolveInstance writes them with its own running
        /// index in this order. The line and location outputs are hidden by default.
        /// </summary>
        private static readonly ParamDefinition[] outputs = new ParamDefinition[]
        {
            new ParamDefinition(new Param_AngularDimension { Name = "Angle Dimension", NickName = "A", Description = "The Rhino anglular dimension"}, ParamRelevance.Binding),
            new ParamDefinition(new Param_Line { Name = "Line A", NickName = "La", Description = "The line which defines the direction of the first leg of the angle.", Hidden =  true}, ParamRelevance.Binding),
            new ParamDefinition(new Param_Line { Name = "Line B", NickName = "Lb", Description = "The line which defines the direction of the second leg of the angle.", Hidden =  true}, ParamRelevance.Binding),
            new ParamDefinition(new Param_Point { Name = "Dimension Location", NickName = "Dl", Description = "A point on the dimension line.", Hidden =  true}, ParamRelevance.Binding),
            new ParamDefinition(new Param_String { Name = "Text Override", NickName = "T", Description = "Dimension text. If left empty the length of the dimension will be used."}, ParamRelevance.Secondary),
            new ParamDefinition(new Param_AnnotationTextSettings { Name = "Text Settings", NickName = "Ts", Description = "Text Settings"}, ParamRelevance.Secondary),
            new ParamDefinition(new Param_AnnotationDimensionSettings { Name = "Dimension Settings", NickName = "Ds", Description = "Dimension Settings"}, ParamRelevance.Secondary),
            new ParamDefinition(new Param_AnnotationArrowSettings { Name = "Arrow Settings", NickName = "As", Description = "Arrow Settings"}, ParamRelevance.Secondary),
            new ParamDefinition(new Param_AnnotationUnitsSettings { Name = "Units Settings", NickName = "Us", Description = "Units Settings"}, ParamRelevance.Secondary),
            new ParamDefinition(new Param_AnnotationToleranceSettings { Name = "Tolerance Settings", NickName = "Ts", Description = "Tolerance Settings"}, ParamRelevance.Secondary),
        };

        public override GH_Exposure Exposure => GH_Exposure.primary;

        /// <summary>
        /// Grasshopper uses this Guid to identify the component type when saving and loading
        /// definitions, so it has to stay fixed.
        /// </summary>
        public override Guid ComponentGuid => new Guid("{08a8ba79-88b0-47c7-8e8b-be30d6ce6b50}");

        protected override Bitmap Icon => UIUtility.LoadSVG("AngleDimension");

        public Component_AngularDimensionFromLines()
          : base("Angle Dimension (Lines)", "Angle Dimension", "Angle Dimension From Lines", ModuleOptions.ComponentsCategory, "Annotations")
        {
        }

        protected override ParamDefinition[] Inputs => inputs;

        protected override ParamDefinition[] Outputs => outputs;

        /// <summary>
        /// Returns a vector at right angles to value that is not unit length. Most inputs are
        /// turned 90 degrees about world Z, so (1,2,3) gives (-2,1,0), whose dot product with the
        /// input is -2+2+0=0. When the unit direction has near-zero X and Y, that result would
        /// collapse to zero, so the XZ plane is used instead: (0,0,5) gives (5,0,0). Vectors
        /// shorter than tolerance give Vector3d.Zero.
        /// </summary>
        public static Vector3d PerpVector(Vector3d value, double tolerance = 1E-09)
        {
            var vectorLength = value.Length;
            if (vectorLength < tolerance)
            {
                return Vector3d.Zero;
            }
            var vectorDirection = value / vectorLength;
            // The test uses the unit direction so that the tolerance is independent of length, but
            // the returned components come from the raw value.
            if (Vector3d.Zero.EpsilonEquals(new Vector3d(vectorDirection.X, vectorDirection.Y, 0), tolerance))
            {
                return new Vector3d(value.Z, 0, -value.X);
            }
            return new Vector3d(-value.Y, value.X, 0);
        }

        protected override void SolveInstance(IGH_DataAccess DA)
        {
            var index = 0;

            // Only a failed read of the first input stops the solve, in which case no outputs are
            // set. The later reads leave their values null when nothing is supplied.
            if (!TryGetData(DA, inputs[index++].Param.Name, out GH_AngularDimension sourceDimension)) return;
            TryGetData(DA, inputs[index++].Param.Name, out Line? lineA);
            TryGetData(DA, inputs[index++].Param.Name, out Line? lineB);
            TryGetData(DA, inputs[index++].Param.Name, out Point3d? dimensionLocation);
            TryGetData(DA, inputs[index++].Param.Name, out string textOverride);
            TryGetData(DA, inputs[index++].Param.Name, out GH_AnnotationTextSettings textSettings);
            TryGetData(DA, inputs[index++].Param.Name, out GH_AnnotationDimensionSettings dimSettings);
            TryGetData(DA, inputs[index++].Param.Name, out GH_AnnotationArrowSettings arrowSettings);
            TryGetData(DA, inputs[index++].Param.Name, out GH_AnnotationUnitsSettings unitSettings);
            TryGetData(DA, inputs[index++].Param.Name, out GH_AnnotationToleranceSettings toleranceSettings);


            // Overrides start from the incoming dimension. Each settings input then writes into
            // the same object through ref, in a fixed order, so a later input can overwrite a
            // field that an earlier one set.
            var dimOverrides = sourceDimension?.GetOverrides();
            textSettings?.GetDimensionStyle(ref dimOverrides);
            dimSettings?.GetDimensionStyle(ref dimOverrides);
            arrowSettings?.GetDimensionStyle(ref dimOverrides);
            unitSettings?.GetDimensionStyle(ref dimOverrides);
            toleranceSettings?.GetDimensionStyle(ref dimOverrides);

            // DuplicateShallow is used so that the adjustments below do not move the incoming
            // dimension.
            var dimension = sourceDimension?.Value?.DuplicateShallow() as AngularDimension;
            if (dimension == null)
            {
                // With no incoming dimension, a placeholder is made from a quarter arc of radius
                // double.Epsilon on world XY. It only matters as a fallback source for lines that
                // are also missing.
                dimension = new AngularDimension(new Arc(new Circle(Plane.WorldXY, double.Epsilon), Math.PI * 0.5), 0);
                dimension.DimlinePoint = Point2d.Origin;
            }

            if (lineA == null)
            {
                // A missing line is rebuilt from the dimension's own definition and arrow points,
                // which are 2D in its plane and mapped back to world space here.
                var from = dimension.Plane.PointAt(dimension.DefPoint1.X, dimension.DefPoint1.Y);
                var to = dimension.Plane.PointAt(dimension.ArrowPoint1.X, dimension.ArrowPoint1.Y);
                lineA = new Line(from, to);
            }

            if (lineB == null)
            {
                var from = dimension.Plane.PointAt(dimension.DefPoint2.X, dimension.DefPoint2.Y);
                var to = dimension.Plane.PointAt(dimension.ArrowPoint2.X, dimension.ArrowPoint2.Y);
                lineB = new Line(from, to);
            }

            // Five points go into the plane fit: both ends of each line, and the dimension
            // location or, failing that, a repeat of line A's start.
            var points = new Point3d[]{ lineA.Value.From, lineA.Value.To, lineB.Value.From, lineB.Value.To, dimensionLocation ?? lineA.Value.From };
            Vector3d xaxis, yaxis;
            Point3d origin;
            Plane plane;
            // If the fit fails, the plane is spanned by the two line directions around the
            // midpoint of their start points. Parallel directions give an invalid plane and stop
            // the solve with an error.
            if (Plane.FitPlaneToPoints(points, out plane) == PlaneFitResult.Failure)
            {
                xaxis = lineA.Value.Direction; xaxis.Unitize();
                yaxis = lineB.Value.Direction; yaxis.Unitize();
                origin = (lineA.Value.From + lineB.Value.From) * 0.5;
                plane = new Plane(origin, xaxis, yaxis);

                if (!plane.IsValid)
                {
                    AddRuntimeMessage(GH_RuntimeMessageLevel.Error, "Failed to found a valid plane");
                    return;
                }

            }

            // Projecting both lines onto the plane keeps the vertex and the angle planar even when
            // the inputs are slightly skewed.
            lineA = new Line(plane.ClosestPoint(lineA.Value.From), plane.ClosestPoint(lineA.Value.To));
            lineB = new Line(plane.ClosestPoint(lineB.Value.From), plane.ClosestPoint(lineB.Value.To));

            var center = Point3d.Unset;
            double x, y;
            // The vertex is normally the point where the two lines, taken as unbounded, cross,
            // read at parameter x on line A.
            if (!Rhino.Geometry.Intersect.Intersection.LineLine(lineA.Value, lineB.Value, out x, out y))
            {
                // When no crossing is found, four distances are compared: each line's length and
                // the two cross distances from one line's start to the other's end. Strict
                // greater-than keeps the earlier check on ties. The center becomes line A's start
                // if one of the first two checks wins last, otherwise line B's start. If all four
                // are zero, no center exists and the solve stops.
                var dist = 0d;
                double d;
                if ((d = lineA.Value.From.DistanceTo(lineA.Value.To)) > dist)
                {
                    dist = d;
                    center = lineA.Value.From;
                }

                if ((d = lineA.Value.From.DistanceTo(lineB.Value.To)) > dist)
                {
                    dist = d;
                    center = lineA.Value.From;
                }

                if ((d = lineB.Value.From.DistanceTo(lineA.Value.To)) > dist)
                {
                    dist = d;
                    center = lineB.Value.From;
                }

                if ((d = lineB.Value.From.DistanceTo(lineB.Value.To)) > dist)
                {
                    dist = d;
                    center = lineB.Value.From;
                }

                if (dist == 0)
                {
                    AddRuntimeMessage(GH_RuntimeMessageLevel.Error, "Failed to found a valid center");
                    return;
                }
            }
            else
            {
                center = lineA.Value.PointAt(x);
            }

            if (dimensionLocation != null)
            {
                //locate the plane at the center of the lines and offset the dimension location to get planar radius
                plane = new Plane(center, lineA.Value.To, dimensionLocation.Value);
                // A given location fixes the plane through the center, line A's end and that
                // point, so the arc passes through the location.
                dimension.AdjustFromPoints(plane, center, lineA.Value.To, lineB.Value.To, dimensionLocation.Value);
            }
            else
            {
                //calculate all input information to find default offset
                var dir = lineA.Value.Direction;
                // With no location, the arc plane is chosen from the cross product of the
                // directions, which is the plane normal. It has line A's direction as X, and its Y
                // axis is picked case by case.
                var refVector = Vector3d.CrossProduct(dir, lineB.Value.Direction);
                var direction = lineA.Value.To - center;
                var refPerp = PerpVector(direction, RhinoMath.ZeroTolerance); // Perpendicular to direction -> Best guess for normal if no vector can be calculated
                var specialNormal = Vector3d.CrossProduct(direction, refPerp);
                refVector.Unitize();
                // Parallel or degenerate lines give a zero normal, so the Y axis falls back to a
                // perpendicular of the center-to-end vector.
                if (refVector.IsZero)
                {
                    // None of the line orientations are valid, make a perpendicular
                    refPerp.Unitize();
                    plane = new Plane(center, lineA.Value.Direction, refPerp);
                }
                else if (Math.Abs(refVector.Z) < RhinoMath.ZeroTolerance)
                {
                    //the normal lies in the world XY plane, use the world X axis as reference to define plane
                    refPerp.Unitize();
                    // For a horizontal normal, the sign of its dot product with refPerp picks
                    // which way the cross product of the normal with world X is used as Y.
                    var direct = refPerp * refVector;
                    var someRef = Vector3d.CrossProduct(refVector, Vector3d.XAxis);
                    plane = new Plane(center, lineA.Value.Direction, direct < 0 ? someRef : -someRef);
                }
                else
                {
                    // In the general case, line B's direction is the Y axis, flipped when the
                    // normal points against direction crossed with its perpendicular.
                    specialNormal.Unitize();
                    var direct = specialNormal * refVector;
                    var someReference = lineB.Value.Direction;
                    plane = new Plane(center, lineA.Value.Direction, direct > 0 ? someReference : -someReference);
                }

                //locate the plane at the center of the lines and offset the dimension location to get planar radius
                var rad = Math.Max(lineA.Value.To.DistanceTo(center), lineB.Value.To.DistanceTo(center));

                // The line ends are turned into polar angles in the new plane with Atan2, which
                // returns values in the range -pi to pi.
                double u0, v0;
                plane.ClosestParameter(lineA.Value.To, out u0, out v0);
                double u1, v1;
                plane.ClosestParameter(lineB.Value.To, out u1, out v1);
                var domain = new Interval(Math.Atan2(v0, u0), Math.Atan2(v1, u1));
                // If the end angle is below the start, 2*pi is added so the interval runs upward.
                // For example, a start of 2.356 and an end of -2.356 becomes 2.356 to 3.927, a
                // quarter turn whose middle is pi.
                domain = new Interval(domain.T0, domain.T1 < domain.T0 ? Math.PI *2 + domain.T1 : domain.T1);
                // The radius is the larger distance from the center to either line end, so the
                // default arc reaches past the shorter leg. Its midpoint becomes the dimension
                // location that is reported on the output.
                var arc = new Arc(new Circle(plane, rad), domain);
                dimensionLocation = arc.MidPoint;

                dimension.AdjustFromPoints(plane, center, lineA.Value.To, lineB.Value.To, dimensionLocation.Value);
            }

            var m_dimension = new GH_AngularDimension(dimension);
            // The overrides are applied to a new wrapper around the adjusted dimension, not to the
            // incoming one.
            m_dimension.SetOverrides(dimOverrides);

            // With no incoming dimension this compares null to BackgroundColor and so is false.
            m_dimension.Value.MaskUsesViewportColor = sourceDimension?.Value?.MaskColorSource == DimensionStyle.MaskType.BackgroundColor;
            // The text override wins. Without it the incoming dimension's text is kept, and with
            // neither the text is null, which the input description treats as showing the measured
            // value.
            m_dimension.Value.PlainText = textOverride ?? sourceDimension?.Value?.PlainUserText;
            if (sourceDimension?.Value?.TextIsWrapped == true) m_dimension.Value.WrapText();


            var outIndex = 0;
            // Outputs are given as lambdas and written in the order of the outputs array. The
            // settings outputs are read back from the merged overrides, not from the raw settings
            // inputs.
            TrySetData(DA, outputs[outIndex++].Param.Name, () => m_dimension);
            TrySetData(DA, outputs[outIndex++].Param.Name, () => m_dimension.Line1);
            TrySetData(DA, outputs[outIndex++].Param.Name, () => m_dimension.Line2);
            TrySetData(DA, outputs[outIndex++].Param.Name, () => m_dimension.DimlinePoint);
            TrySetData(DA, outputs[outIndex++].Param.Name, () => m_dimension.Value.PlainUserText);
            TrySetData(DA, outputs[outIndex++].Param.Name, () => GH_AnnotationTextSettings.Attributes.From(dimOverrides));
            TrySetData(DA, outputs[outIndex++].Param.Name, () => GH_AnnotationDimensionSettings.Attributes.From(dimOverrides));
            TrySetData(DA, outputs[outIndex++].Param.Name, () => GH_AnnotationArrowSettings.Attributes.From(dimOverrides));
            TrySetData(DA, outputs[outIndex++].Param.Name, () => GH_AnnotationUnitsSettings.Attributes.From(dimOverrides));
            TrySetData(DA, outputs[outIndex++].Param.Name, () => GH_AnnotationToleranceSettings.Attributes.From(dimOverrides));
        }
    }
}
