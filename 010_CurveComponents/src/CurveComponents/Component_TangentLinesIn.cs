using System;
using Grasshopper.Kernel;
using Rhino;
using Rhino.Geometry;

namespace CurveComponents
{
    /// <summary>
    /// Creates internal tangent lines between circles
    /// </summary>
    public class Component_TangentLinesIn : GH_Component
    {
        /// <summary>
        /// Initializes a new instance of the Component_TangentLinesIn class.
        /// </summary>
        public Component_TangentLinesIn()
          : base("Tangent Lines (In)", "TanIn",
              "Create internal tangent lines between circles",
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
            pManager.AddLineParameter("Tangent 1", "T1", "Primary interior tangent", GH_ParamAccess.item);
            pManager.AddLineParameter("Tangent 2", "T2", "Secondary interior tangent", GH_ParamAccess.item);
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

            // Circle B's centre must lie on circle A's plane within 1e-4, or the planar solve does
            // not apply.
            if (Math.Abs(circle0.Plane.DistanceTo(circle1.Center)) > 1e-4)
            {
                this.AddRuntimeMessage(GH_RuntimeMessageLevel.Error, "Input circles must be co-planar");
                return;
            }
            // The normals must also be parallel within one degree, in either direction.
            if (circle0.Plane.ZAxis.IsParallelTo(circle1.Plane.ZAxis, RhinoMath.ToRadians(1)) == 0)
            {
                this.AddRuntimeMessage(GH_RuntimeMessageLevel.Error, "Input circles must be co-planar");
                return;
            }

            // Solve internal tangents
            Line line0;
            Line line1;
            string failure = null;
            // Overlap is reported as a warning, since both inputs are valid circles.
            if (!SolveInteriorTangents(circle0, circle1, out line0, out line1, out failure))
            {
                this.AddRuntimeMessage(GH_RuntimeMessageLevel.Warning, failure);
                return;
            }

            // Store data in output parameters
            DA.SetData(0, line0);
            DA.SetData(1, line1);
        }

        /// <summary>
        /// Determine internal tangents for two circles
        /// </summary>
        /// <param name="tan0">The first tangent as a line segment</param>
        /// <param name="tan1">The second tangent as a line segment</param>
        /// <param name="failure">Failure message</param>
        /// <returns>true if successful, false on error</returns>
        public static bool SolveInteriorTangents(Circle circle0, Circle circle1, out Line tan0, out Line tan1, out string failure)
        {
            tan0 = Line.Unset;
            tan1 = Line.Unset;
            failure = null;

            var radius0 = circle0.Radius;
            var radius1 = circle1.Radius;
            var distance = circle0.Center.DistanceTo(circle1.Center);

            // Internal tangents exist only when the circles are fully separate. Touching or
            // overlapping circles, where the sum of radii is at least the distance, are rejected,
            // which also keeps the distance greater than zero below.
            if (radius0 + radius1 >= distance)
            {
                failure = "Circles A and B intersect, no internal tangents are possible";
                return false;
            }

            // The solve uses a local frame, with A at the origin and B at (distance, 0, 0) in
            // WorldXY.
            var circleLocA = new Circle(Plane.WorldXY, radius0);
            var circleLocB = new Circle(Plane.WorldXY, radius1);
            circleLocB.Center = new Point3d(distance, 0.0, 0.0);

            // The ratio (r0 + r1) / d is below 1 after the check above, but it is clamped anyway
            // so Acos never sees a value outside [-1, 1]. For example, radii 1 and 1 at distance 4
            // give div 0.5 and an angle of 60 degrees.
            var div = (radius1 + radius0) / distance;
            if (div <= -1.0) div = -1.0;
            else if (div >= 1) div = 1;

            var angle = Math.Acos(div);
            // Each internal tangent touches A at some angle and touches B at the opposite angle,
            // offset by PI, because the line crosses between the centres. The second tangent
            // mirrors the first in X.
            tan0.From = circleLocA.PointAt(angle);
            tan0.To = circleLocB.PointAt(angle + Math.PI);
            tan1.From = circleLocA.PointAt(-angle);
            tan1.To = circleLocB.PointAt(Math.PI - angle);

            if (circle0.Plane != Plane.WorldXY)
            {
                // This maps the local frame onto circle A's plane.
                var xform = Transform.ChangeBasis(circle0.Plane, Plane.WorldXY);
                tan0.Transform(xform);
                tan1.Transform(xform);
            }

            var u = 0.0;
            var v = 0.0;
            // This finds B's direction in plane A's coordinates and rotates the tangents about A's
            // normal so the local X axis points at B. It must come after the basis change.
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
            get { return new Guid("{E0168047-C46A-48c6-8595-2FB3D8574F23}"); }
        }

        /// <summary>
        /// Icon
        /// </summary>
        protected override System.Drawing.Bitmap Icon
        {
            get { return Properties.Resources.CircleTanTan2_24x24; }
        }
    }
}
