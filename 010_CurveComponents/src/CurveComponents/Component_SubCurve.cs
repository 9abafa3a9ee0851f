using System;
using System.Linq;

using Rhino;
using Rhino.DocObjects;
using Rhino.Geometry;

using Grasshopper;

using Grasshopper.Kernel;
using Grasshopper.Kernel.Parameters;
using Grasshopper.Kernel.Types;

namespace CurveComponents
{
    /// <summary>
    /// Represents the "Extract a subcurve from a curve object"-Component object.
    /// </summary>
    public class Component_SubCurve : GH_Component
    {
        /// <summary>
        /// Initializes a new instance of the SubCurve Component class.
        /// </summary>
        public Component_SubCurve()
            : base("Sub Curve", "SubCrv",
              "Construct a curve from the sub-domain of a base curve.",
              "Curve", "Spline")
        {
        }

        /// <summary>
        /// Registers all the input parameters for this component.
        /// </summary>
        protected override void RegisterInputParams(GH_InputParamManager pManager)
        {
            pManager.AddCurveParameter("Base curve", "C", "Base curve", GH_ParamAccess.item);
            pManager.AddIntervalParameter("Domain", "D", "Sub-domain to extract", GH_ParamAccess.item);
        }

        /// <summary>
        /// Registers all the output parameters for this component.
        /// </summary>
        protected override void RegisterOutputParams(GH_OutputParamManager pManager)
        {
            pManager.AddCurveParameter("Curve", "C", "Resulting sub curve", GH_ParamAccess.item);
        }

        /// <summary>
        /// This is the method that actually does the work.
        /// </summary>
        /// <param name="DA">The DA object is used to retrieve from inputs and store in outputs.</param>
        protected override void SolveInstance(IGH_DataAccess DA)
        {
            Curve crv = null;
            Interval dom = Interval.Unset;

            if (!DA.GetData(0, ref crv)) { return; }
            if (!DA.GetData(1, ref dom)) { return; }

            // An unset or invalid interval gives no output and no message.
            if (!dom.IsValid) { return; }

            // A reversed domain is flipped to increasing, so direction of the input interval does
            // not reverse the sub curve.
            dom.MakeIncreasing();
            // Clamping to the curve domain means, for a domain 0 to 10, an input of -2 to 15 trims
            // to 0 to 10.
            if (dom.T0 < crv.Domain.Min) { dom.T0 = crv.Domain.Min; }
            if (dom.T1 > crv.Domain.Max) { dom.T1 = crv.Domain.Max; }

            // A degenerate domain can make Trim return null, which is reported as an error.
            Curve subcrv = crv.Trim(dom);
            if (subcrv == null || !subcrv.IsValid)
            {
                AddRuntimeMessage(GH_RuntimeMessageLevel.Error, "Failed to extract subcurve.");
                return;
            }
            DA.SetData(0, subcrv);
        }

        /// <summary>
        /// Gets the exposure level of this component.
        /// </summary>
        public override GH_Exposure Exposure
        {
            get { return GH_Exposure.secondary | GH_Exposure.obscure; }
        }

        /// <summary>
        /// Gets the unique ID for this component. Do not change this ID after release.
        /// </summary>
        public override Guid ComponentGuid
        {
            get { return new Guid("{429CBBA9-55EE-4e84-98EA-876C44DB879A}"); }
        }

        protected override System.Drawing.Bitmap Icon
        {
            get { return CurveComponents.Properties.Resources.SubCurve_24x24; }
        }
    }
}
