/*
 * Computes the two external tangent segments of two coplanar circles and outputs them as lines.
 * SolveInstance requires both circles to be valid, B's center to lie within 1e-4 of A's plane, and
 * the normals to be parallel within one degree; it then calls SolveExteriorTangents. That method
 * rejects nested circles and solves the tangent points in a local frame with A at the origin and B
 * on the positive X axis. It then moves the lines into A's plane and rotates them about A's normal
 * toward B's center. A failure becomes a warning, and no lines are output.
 */
using System;
using Grasshopper.Kernel;
using Rhino;
using Rhino.Geometry;

namespace CurveComponents
{
    /// <summary>
    /// Creates external tangent lines between circles
    /// </summary>
    public class Component_TangentLinesEx : GH_Component
    {
        /// <summary>
        /// Initializes a new instance of the Component_TangentLinesEx class.
        /// </summary>
        public Component_TangentLinesEx()
          : base("Tangent Lines (Ex)", "TanEx",
              "Create external tangent lines between circles",
              "Curve", "Primitive")
        {
        }

        /// <summary>
        /// Registers all the input parameters for this component.
        /// </summary>
        protected override void RegisterInputParams(GH_Component.GH_InputParamManager pManager)
        {
            pManager.AddCircleParameter("Circle A", "A", "First base circle", GH_ParamAccess.item);
            pManager.AddCircleParameter("Circle B", "B", "Second base circle", GH_ParamAccess.item);
        }

        /// <summary>
        /// Registers all the output parameters for this component.
        /// </summary>
        protected override void RegisterOutputParams(GH_Component.GH_OutputParamManager pManager)
        {
            pManager.AddLineParameter("Tangent 1", "T1", "Primary exterior tangent", GH_ParamAccess.item);
            pManager.AddLineParameter("Tangent 2", "T2", "Secondary exterior tangent", GH_ParamAccess.item);
        }

        /// <summary>
        /// This is the method that actually does the work.
        /// </summary>
        /// <param name="DA">The DA object is used to retrieve from inputs and store in outputs.</param>
        protected override void SolveInstance(IGH_DataAccess DA)
        {
            // Gather input data
            var circle0 = Circle.Unset;
            var circle1 = Circle.Unset;
            if (!DA.GetData(0, ref circle0)) return;
            if (!DA.GetData(1, ref circle1)) return;
            if (!circle0.IsValid) return;
            if (!circle1.IsValid) return;

            // A center on the plane alone would accept a tilted circle B, and parallel normals
            // alone would accept an offset parallel plane, so both tests are needed.
            if (Math.Abs(circle0.Plane.DistanceTo(circle1.Center)) > 1e-4)
            {
                this.AddRuntimeMessage(GH_RuntimeMessageLevel.Error, "Input circles must be co-planar");
                return;
            }
            // A result of 0 means not parallel; antiparallel normals (-1) still pass.
            if (circle0.Plane.ZAxis.IsParallelTo(circle1.Plane.ZAxis, RhinoMath.ToRadians(1)) == 0)
            {
                this.AddRuntimeMessage(GH_RuntimeMessageLevel.Error, "Input circles must be co-planar");
                return;
            }

            // Solve external tangents
            Line line0;
            Line line1;
            string failure = null;
            if (!SolveExteriorTangents(circle0, circle1, out line0, out line1, out failure))
            {
                this.AddRuntimeMessage(GH_RuntimeMessageLevel.Warning, failure);
                return;
            }

            // Store data in output parameters
            DA.SetData(0, line0);
            DA.SetData(1, line1);
        }

        /// <summary>
        /// Determine exterior tangents for two circles
        /// </summary>
        /// <param name="tan0">The first tangent as a line segment</param>
        /// <param name="tan1">The second tangent as a line segment</param>
        /// <param name="failure">Failure message</param>
        /// <returns>true if successful, false on error</returns>
        public static bool SolveExteriorTangents(Circle circle0, Circle circle1, out Line tan0, out Line tan1, out string failure)
        {
            tan0 = Line.Unset;
            tan1 = Line.Unset;
            failure = null;

            var radius0 = circle0.Radius;
            var radius1 = circle1.Radius;
            var distance = circle0.Center.DistanceTo(circle1.Center);

            // Touching counts as contained: with r0 = 1, r1 = 3 and centers 2 apart, 2 + 1 <= 3,
            // so there are no external tangents. These checks also reject concentric circles.
            if (distance + radius0 <= radius1)
            {
                failure = "Circle B contains circle A, no external tangents are possible";
                return false;
            }
            if (distance + radius1 <= radius0)
            {
                failure = "Circle A contains circle B, no external tangents are possible";
                return false;
            }

            // Local frame: A is centered at the origin and B at (distance, 0, 0), both in world
            // XY.
            var circleLocA = new Circle(Plane.WorldXY, radius0);
            var circleLocB = new Circle(Plane.WorldXY, radius1);
            circleLocB.Center = new Point3d(distance, 0.0, 0.0);

            // Radii equal within 1e-9: the tangents are the segments at y = radius and y =
            // -radius, running from x = 0 to x = distance.
            if (Math.Abs(radius0 - radius1) < 1e-9)
            {
                tan0 = new Line(0.0, radius0, 0.0, distance, radius1, 0.0);
                tan1 = new Line(0.0, -radius0, 0.0, distance, -radius1, 0.0);
            }
            else if (radius0 < radius1)
            {
                // Both circles use the same angle because their radii to a shared external tangent
                // are parallel. Example: r0 = 1, r1 = 2 and distance 4 give div 0.25 and angle
                // about 1.318, so the tangent points lie at about 1.823 and 4.460 radians on each
                // circle. The clamp keeps Acos inside its domain.
                var div = (radius1 - radius0) / distance;
                if (div <= -1) div = -1;
                else if (div >= 1) div = 1;

                var angle = Math.Acos(div);
                tan0.From = circleLocA.PointAt(Math.PI - angle);
                tan0.To = circleLocB.PointAt(Math.PI - angle);
                tan1.From = circleLocA.PointAt(Math.PI + angle);
                tan1.To = circleLocB.PointAt(Math.PI + angle);
            }
            else
            {
                var div = (radius0 - radius1) / distance;
                if (div <= -1) div = -1;
                else if (div >= 1) div = 1;

                var angle = Math.Acos(div);
                // With A the larger circle, the points sit at +angle and -angle from the positive
                // X axis, on the side facing B.
                tan0.From = circleLocA.PointAt(angle);
                tan0.To = circleLocB.PointAt(angle);
                tan1.From = circleLocA.PointAt(-angle);
                tan1.To = circleLocB.PointAt(-angle);
            }

            // The lines are re-expressed from world XY into circle A's plane. The test skips the
            // transform when A already lies in world XY.
            if (circle0.Plane != Plane.WorldXY)
            {
                var xform = Transform.ChangeBasis(circle0.Plane, Plane.WorldXY);
                tan0.Transform(xform);
                tan1.Transform(xform);
            }

            var u = 0.0;
            var v = 0.0;
            // u and v are B's center in A's plane coordinates. Atan2 gives the angle from A's X
            // axis to B, so rotating about A's normal at A's center turns the local +X direction
            // toward B. Example: (0, 5) gives a rotation of π/2.
            circle0.Plane.ClosestParameter(circle1.Center, out u, out v);
            if (u != 0.0 || v != 0.0)
            {
                var radians = Math.Atan2(v, u);
                var xform = Transform.Rotation(radians, circle0.Normal, circle0.Center);
                tan0.Transform(xform);
                tan1.Transform(xform);
            }

            return true;
        }

        /// <summary>
        /// Exposure
        /// </summary>
        public override GH_Exposure Exposure
        {
            get { return GH_Exposure.primary | GH_Exposure.obscure; }
        }

        /// <summary>
        /// Unique identifier
        /// </summary>
        public override Guid ComponentGuid
        {
            get { return new Guid("{D6D68C93-D00F-4cd5-BA89-903C7F6BE64C}"); }
        }

        /// <summary>
        /// Icon
        /// </summary>
        protected override System.Drawing.Bitmap Icon
        {
            get { return Properties.Resources.CircleTanTan_24x24; }
        }
    }
}
