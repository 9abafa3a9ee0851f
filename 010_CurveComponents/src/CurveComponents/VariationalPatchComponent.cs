/*
 * Declares a hidden, obsolete Grasshopper component, built on the shared BrepDecorationComponent
 * base, that registers the inputs and outputs of a continuous patch. The inputs are brep edges
 * with per-edge continuity codes, boundary and internal curves, internal points, and solver
 * settings such as stiffness, degree, refinements, parameter domain, spans and several tolerances.
 * The outputs are a patch brep and four flags for whether the internal, G0, G1 and G2 tolerances
 * were met. Grasshopper indexes parameters in registration order, so inserting or reordering a
 * parameter changes the index of every parameter after it.
 */
using FilletEdgeComponents;
using Grasshopper;
using Grasshopper.Kernel;
using Grasshopper.Kernel.Parameters;
using Grasshopper.Kernel.Types;
using System;
using System.Drawing;

namespace CurveComponents
{
    internal class VariationalPatchComponent : BrepDecorationComponent
    {
        /// <summary>
        /// Passes the name, nickname and description, and places the component on the Surface tab
        /// in the Freeform panel.
        /// </summary>
        public VariationalPatchComponent()
          : base("Continuous Patch", "CPatch",
              "Creates a G0/G1/G2 continuous patch",
              "Surface", "Freeform")
        {
            DrawEdgeDirection = false; // because of the shared code base, we need to make sure the property is set to false.
        }

        /// <summary>
        /// Hidden exposure keeps the component off the toolbar.
        /// </summary>
        public override GH_Exposure Exposure => GH_Exposure.hidden;

        public override bool Obsolete => true;

        /// <summary>
        /// A constant Guid lets saved definitions find this component again.
        /// </summary>
        public override Guid ComponentGuid => new Guid("9DEA94E5-B9BE-421A-B42F-A546977C4932");

        protected override Bitmap Icon => Properties.Resources.FillSrf_24x24;

        protected override void RegisterInputParams(GH_Component.GH_InputParamManager pManager)
        {
            // Each Add call returns the new parameter's index, so wrapping it in Params.Input
            // marks that same parameter optional.
            Params.Input[pManager.AddBrepParameter("Brep", "B", "Brep", GH_ParamAccess.list)].Optional = true;
            // Tree access hands the whole data tree to a single solve instead of one item per
            // iteration.
            Params.Input[pManager.AddIntegerParameter("Brep Edges", "E", "Brep Edge indices. These edges are part of the patch boundary.", GH_ParamAccess.tree)].Optional = true;

            // The codes are 0, 1 and 2, and the default of 1 requests G1 when nothing is wired.
            Params.Input[pManager.AddIntegerParameter("Edge Continuities", "EC", "Continuities of the brep edges ( 0 = G0, 1 = G1, 2 = G2 )", GH_ParamAccess.tree, 1)].Optional = true;
            Params.Input[pManager.AddCurveParameter("Outer Curves", "OC", "Wire curves that are part of the patch boundary (G0)", GH_ParamAccess.list)].Optional = true;
            Params.Input[pManager.AddCurveParameter("Inner Curves", "IC", "Internal wire curves that are not part of the patch boundary (I)", GH_ParamAccess.list)].Optional = true;
            Params.Input[pManager.AddPointParameter("Points", "IP", "Internal points (I)", GH_ParamAccess.list)].Optional = true;

            // These three inputs have default values, so they carry data even when left unwired.
            pManager.AddNumberParameter("Stiffness", "S", "Stiffness of the patch. Higher values give flatter results.", GH_ParamAccess.item, 0.0);
            pManager.AddIntegerParameter("Degree", "G", "Degree of the surface", GH_ParamAccess.item, 5);
            pManager.AddIntegerParameter("Refinements", "R", "Maximum number of refinements", GH_ParamAccess.item, 7);

            // The indexer returns a general parameter, and the as-cast gives null if it is not a
            // Param_Integer, hence the check. The named values map 0 to 3 onto a pick list, and
            // the default 1 selects Molded.
            var paramDomain = pManager[pManager.AddIntegerParameter("Domain", "D", "Parameter domain method", GH_ParamAccess.item, 1)] as Param_Integer;
            if (paramDomain != null)
            { 
                paramDomain.AddNamedValue("Projected", 0);
                paramDomain.AddNamedValue("Molded", 1);
                paramDomain.AddNamedValue("Untrimmed", 2);
                paramDomain.AddNamedValue("MultiBlend", 3);
            }
            // Marking the input as an angle in degrees lets the user enter degrees, and the
            // default 0.0 means no rotation.
            var paramAngle = pManager[pManager.AddNumberParameter("UV Rotation", "UV", "Rotation angle of the UV domain", GH_ParamAccess.item, 0.0)] as Param_Number;
            paramAngle.Optional = true;
            paramAngle.AngleParameter = true;
            paramAngle.UseDegrees = true;

            pManager.AddIntegerParameter("SpansU", "nU", "Initial number of surface U-spans", GH_ParamAccess.item, 1);
            pManager.AddIntegerParameter("SpansV", "nV", "Initial number of surface V-spans", GH_ParamAccess.item, 1);

            Params.Input[pManager.AddSurfaceParameter("Initial surface", "IS", "Initial surface. Input curves are projected to this initial surface to get a UV parameterization.", GH_ParamAccess.item)].Optional = true;
            pManager.AddBooleanParameter("Preserve Edges", "PE", "Preserve the edges of the initial surface.", GH_ParamAccess.item, false);

            // This input has no default, so it can arrive empty.
            pManager[pManager.AddNumberParameter("Tolerance", "T", "Positional tolerance", GH_ParamAccess.item)].Optional = true;
            var paramAngleTol = pManager[pManager.AddNumberParameter("Angle Tolerance", "A", "Angle tolerance", GH_ParamAccess.item)] as Param_Number;
            paramAngleTol.Optional = true;
            paramAngleTol.AngleParameter = true;
            paramAngleTol.UseDegrees = true;

            // The value is a fraction in [0..1], so the default 0.01 allows a 1% curvature
            // difference.
            Params.Input[pManager.AddNumberParameter("Relative Curvature Tolerance", "C", "Relative curvature tolerance [0..1]", GH_ParamAccess.item, 0.01)].Optional = true;
            // The default is taken from the document tolerance at the moment the inputs are
            // registered.
            Params.Input[pManager.AddNumberParameter("Curvature Zero Tolerance", "C", "Curvature value considered to be flat. Relative curvature tolerance is used, which will give a possibly large relative difference between two very small values that can both be considered flat."
              , GH_ParamAccess.item, DocumentTolerance())].Optional = true;
            pManager[pManager.AddNumberParameter("InternalTol", "IT", "Positional tolerance for internal curves", GH_ParamAccess.item)].Optional = true;
        }

        protected override void RegisterOutputParams(GH_Component.GH_OutputParamManager pManager)
        {
            pManager.AddBrepParameter("Patch", "P", "Patch result", GH_ParamAccess.item);
            // The four flags are optional, so only the patch is required on output.
            Params.Output[pManager.AddBooleanParameter("Internal", "I", "Internal tolerance met", GH_ParamAccess.item)].Optional = true;
            Params.Output[pManager.AddBooleanParameter("Position", "G0", "Positional continuity tolerance met", GH_ParamAccess.item)].Optional = true;
            Params.Output[pManager.AddBooleanParameter("Tangent", "G1", "Tangent continuity tolerance met", GH_ParamAccess.item)].Optional = true;
            Params.Output[pManager.AddBooleanParameter("Curvature", "G2", "Curvature continuity tolerance met", GH_ParamAccess.item)].Optional = true;
        }

    }
}
