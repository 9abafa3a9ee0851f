using System;

using Grasshopper.Kernel;

namespace CurveComponents
{
    /// <summary>
    /// Creates a Knot Vector based of form, degree and count.
    /// </summary>
    public class Component_NurbsKnotVector : GH_Component
    {
        /// <summary>
        /// Initializes a new instance of the KnotVector Component class.
        /// </summary>
        public Component_NurbsKnotVector()
            : base("Knot Vector", "Knots",
              "Construct a nurbs curve knot vector.",
              "Curve", "Spline")
        {
        }

        /// <summary>
        /// Registers all the input parameters for this component.
        /// </summary>
        protected override void RegisterInputParams(GH_InputParamManager pManager)
        {
            // Produces a knot vector of degree + count - 1 values, the length NURBS curves here
            // expect.
            pManager.AddIntegerParameter("Count", "N", "Control point count.", GH_ParamAccess.item);
            pManager.AddIntegerParameter("Degree", "D", "Curve Degree.", GH_ParamAccess.item, 3);
            pManager.AddBooleanParameter("Periodic", "P", "Curve periodicity", GH_ParamAccess.item, false);
        }

        /// <summary>
        /// Registers all the output parameters for this component.
        /// </summary>
        protected override void RegisterOutputParams(GH_OutputParamManager pManager)
        {
            pManager.AddNumberParameter("Knots", "K", "Nurbs Knot Vector.", GH_ParamAccess.list);
        }

        /// <summary>
        /// This is the method that actually does the work.
        /// </summary>
        /// <param name="DA">The DA object is used to retrieve from inputs and store in outputs.</param>
        protected override void SolveInstance(IGH_DataAccess DA)
        {
            int pointCount = 0;
            int degree = 0;
            bool periodic = false;

            if (!DA.GetData(0, ref pointCount)) { return; }
            if (!DA.GetData(1, ref degree)) { return; }
            if (!DA.GetData(2, ref periodic)) { return; }

            if (pointCount < 2)
            {
                AddRuntimeMessage(GH_RuntimeMessageLevel.Error, "Cannot compute knot vector for less than 2 points.");
                return;
            }

            // Degree is clamped to 1..11 and then to count - 1, with warnings; the last clamp
            // wins, so two points always give degree 1.
            if (degree <= 0)
            {
                AddRuntimeMessage(GH_RuntimeMessageLevel.Warning, "Degrees cannot be lower than 1.");
                degree = 1;
            }

            if (degree > 11)
            {
                AddRuntimeMessage(GH_RuntimeMessageLevel.Warning, "Degrees cannot be higher than 11.");
                degree = 11;
            }

            if (degree > pointCount - 1)
            {
                AddRuntimeMessage(GH_RuntimeMessageLevel.Warning, "Degrees cannot be higher than [PointCount - 1].");
                degree = pointCount - 1;
            }

            // Example: 5 points at degree 3 gives 7 knots.
            double[] Ut = new double[degree + pointCount - 1];

            if (periodic)
            {
                // Periodic knots are uniform integers 0, 1, 2, … with no end multiplicity.
                for (int i = 0; i < Ut.Length; i++)
                    Ut[i] = i;
            }
            else
            {
                //Compute inner knots.
                int PartCount = 0;

                for (int i = 0; i < Ut.Length; i++)
                {
                    Ut[i] = PartCount;

                    // Only indices between the clamped ends advance the value, giving degree-fold
                    // end knots. Example: 5 points, degree 3: 0,0,0,1,2,2,2.
                    if (i > degree - 2 && i < Ut.Length - degree)
                        PartCount += 1;
                }
            }

            DA.SetDataList(0, Ut);
        }

        /// <summary>
        /// Gets the exposure level of this component.
        /// </summary>
        public override GH_Exposure Exposure
        {
            get { return GH_Exposure.tertiary | GH_Exposure.obscure; }
        }

        /// <summary>
        /// Gets the unique ID for this component. Do not change this ID after release.
        /// </summary>
        public override Guid ComponentGuid
        {
            get { return new Guid("{846470BD-4918-4d00-9388-7E022B2CBA73}"); }
        }

        protected override System.Drawing.Bitmap Icon
        {
            get { return CurveComponents.Properties.Resources.KnotVector_24x24; }
        }
    }
}
