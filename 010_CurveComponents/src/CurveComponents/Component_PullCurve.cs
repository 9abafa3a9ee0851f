/*
 * Pulls a curve onto a surface. It holds a current list-output component, a hidden single-curve
 * component, and an upgrader that swaps the single-curve one for the list one in existing
 * documents. Both components pull onto the first face of the surface with document tolerance. When
 * there is more than one piece, they join the pieces at twice that tolerance. The current
 * component outputs every joined curve, while the hidden one keeps only the first. The upgrader
 * matches the hidden component's GUID and rewires its two inputs and one output onto the
 * replacement.
 */
using System;
using System.Collections.Generic;

using Grasshopper;
using Grasshopper.Kernel;

using Rhino.Geometry;

namespace CurveComponents
{
    public class PullCurveUpgrader : IGH_UpgradeObject
    {
        public DateTime Version => new DateTime(2025, 9, 2, 1, 30, 0);
        /// <summary>
        /// Must equal the ComponentGuid of Component_PullCurve_OBSOLETE, while UpgradeTo must equal
        /// that of Component_PullCurve, or the swap will not pair them.
        /// </summary>
        public Guid UpgradeFrom => new Guid("{6B5812F5-BB36-4d74-97FC-5A1F2F77452D}");
        public Guid UpgradeTo => new Guid("{8db16e9c-2816-4c95-939d-8fecdc30906f}");

        public IGH_DocumentObject Upgrade(IGH_DocumentObject target, GH_Document document)
        {
            // Anything other than a component cannot be upgraded, and a null return reports that
            // no upgrade took place.
            if (target is not IGH_Component componentOld)
                return null;

            // The wire lists are copied into new lists before the swap so they can be reapplied to
            // the replacement's parameters afterward.
            var inputCurveSources = new List<IGH_Param>(componentOld.Params.Input[0].Sources);
            var inputSurfaceSources = new List<IGH_Param>(componentOld.Params.Input[1].Sources);
            var outputRecipients = new List<IGH_Param>(componentOld.Params.Output[0].Recipients);
            var componentNew = GH_UpgradeUtil.SwapComponents(componentOld, UpgradeTo, false);

            // A failed swap returns null, which leaves the document as it was.
            if (componentNew is null)
                return null;

            // Only input 0 (curve), input 1 (surface) and output 0 exist on both components, so
            // these three migrations cover every wire.
            GH_UpgradeUtil.MigrateSources(inputCurveSources, componentNew.Params.Input[0]);
            GH_UpgradeUtil.MigrateSources(inputSurfaceSources, componentNew.Params.Input[1]);
            GH_UpgradeUtil.MigrateRecipients(outputRecipients, componentNew.Params.Output[0]);

            return componentNew;
        }
    }

    public class Component_PullCurve : GH_TaskCapableComponent<Curve[]>
    {
        public Component_PullCurve()
          : base("Pull Curve", "Pull",
              "Pull a curve onto a surface.",
              "Curve", "Util")
        { }

        protected override void RegisterInputParams(GH_Component.GH_InputParamManager pManager)
        {
            pManager.AddCurveParameter("Curve", "C", "Curve to pull", GH_ParamAccess.item);
            pManager.AddSurfaceParameter("Surface", "S", "Surface that pulls", GH_ParamAccess.item);
        }

        protected override void RegisterOutputParams(GH_Component.GH_OutputParamManager pManager)
        {
            pManager.AddCurveParameter("Curve", "C", "Curve pulled onto the surface", GH_ParamAccess.list);
        }

        /// <summary>
        /// The surface input is read as a Brep, and only its first face is used for the pull.
        /// </summary>
        private Curve[] Compute(Curve curve, Brep brep)
        {
            var pulls = Curve.PullToBrepFace(curve, brep.Faces[0], GH_Component.DocumentTolerance());

            if (pulls is null || pulls.Length == 0)
                return null;

            // A single piece needs no joining and is wrapped in a one-element array.
            if (pulls.Length == 1)
                return new[] { pulls[0] };

            // The join tolerance is doubled so pieces with a small gap still join. With a document
            // tolerance of 0.01, ends up to 0.02 apart are joined.
            var joins = Curve.JoinCurves(pulls, GH_Component.DocumentTolerance() * 2.0);

            // If joining yields nothing, only the first piece is returned and the rest are
            // dropped.
            if (joins is null || joins.Length == 0)
                return new[] { pulls[0] };

            return joins;
        }

        protected override void SolveInstance(IGH_DataAccess DA)
        {
            if (InPreSolve)
            {
                Curve curve = null;
                Brep brep = null;
                System.Threading.Tasks.Task<Curve[]> task = null;

                // One task is added per iteration, and it is null when an input is missing.
                if (DA.GetData(0, ref curve) && DA.GetData(1, ref brep))
                {
                    task = System.Threading.Tasks.Task.Run(() => { return Compute(curve, brep); }, CancelToken);
                }

                TaskList.Add(task);
                return;
            }

            if (!GetSolveResults(DA, out Curve[] results))
            {
                Curve curve = null;
                Brep brep = null;

                if (!DA.GetData(0, ref curve)) return;
                if (!DA.GetData(1, ref brep)) return;

                results = Compute(curve, brep);
            }

            if (results != null)
            {
                DA.SetDataList(0, results);
            }
        }

        public override GH_Exposure Exposure => GH_Exposure.secondary | GH_Exposure.obscure;
        public override Guid ComponentGuid => new Guid("{8db16e9c-2816-4c95-939d-8fecdc30906f}");
        protected override System.Drawing.Bitmap Icon => Properties.Resources.PullCurve_24x24;
    }

    /// <summary>
    /// Hidden from the toolbar but kept registered so older documents still load and
    /// PullCurveUpgrader can find and replace it. Its output is a single curve rather than a list.
    /// </summary>
    public class Component_PullCurve_OBSOLETE : GH_TaskCapableComponent<Curve>
    {
        public Component_PullCurve_OBSOLETE()
          : base("Pull Curve", "Pull",
              "Pull a curve onto a surface.",
              "Curve", "Util")
        { }

        protected override void RegisterInputParams(GH_Component.GH_InputParamManager pManager)
        {
            pManager.AddCurveParameter("Curve", "C", "Curve to pull", GH_ParamAccess.item);
            pManager.AddSurfaceParameter("Surface", "S", "Surface that pulls", GH_ParamAccess.item);
        }

        protected override void RegisterOutputParams(GH_Component.GH_OutputParamManager pManager)
        {
            pManager.AddCurveParameter("Curve", "C", "Curve pulled onto the surface", GH_ParamAccess.item);
        }

        private Curve Compute(Curve curve, Brep brep)
        {
            var pulls = Curve.PullToBrepFace(curve, brep.Faces[0], GH_Component.DocumentTolerance());

            if (pulls is null || pulls.Length == 0)
                return null;

            if (pulls.Length == 1)
                return pulls[0];

            var joins = Curve.JoinCurves(pulls, GH_Component.DocumentTolerance() * 2.0);

            if (joins is null || joins.Length == 0)
                return pulls[0];

            // Only the first joined curve is kept; any other joined results are discarded.
            return joins[0];
        }

        protected override void SolveInstance(IGH_DataAccess DA)
        {
            if (InPreSolve)
            {
                Curve curve = null;
                Brep brep = null;
                System.Threading.Tasks.Task<Curve> task = null;

                if (DA.GetData(0, ref curve) && DA.GetData(1, ref brep))
                {
                    task = System.Threading.Tasks.Task.Run(() => { return Compute(curve, brep); }, CancelToken);
                }

                TaskList.Add(task);
                return;
            }

            if (!GetSolveResults(DA, out Curve result))
            {
                Curve crv = null;
                Brep brep = null;

                if (!DA.GetData(0, ref crv)) return;
                if (!DA.GetData(1, ref brep)) return;

                result = Compute(crv, brep);
            }

            if (result is not null)
            {
                DA.SetData(0, result);
            }
        }

        public override GH_Exposure Exposure => GH_Exposure.hidden;
        public override Guid ComponentGuid => new Guid("{6B5812F5-BB36-4d74-97FC-5A1F2F77452D}");
        protected override System.Drawing.Bitmap Icon => Properties.Resources.PullCurve_24x24;
    }
}
