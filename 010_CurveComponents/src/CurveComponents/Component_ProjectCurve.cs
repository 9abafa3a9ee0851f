/*
 * Projects a curve onto a Brep along a direction vector, which defaults to the world Z axis. In
 * the pre-solve pass, SolveInstance queues Compute on a background task. The next pass collects
 * the result, or computes inline when no task result exists. Compute rejects a zero or invalid
 * direction with a warning and returns null, which leaves the output empty. A projection can yield
 * several curves, and all of them are output as a list.
 */
using System;

using Grasshopper;
using Grasshopper.Kernel;

using Rhino.Geometry;

namespace CurveComponents
{
    public class Component_ProjectCurve : GH_TaskCapableComponent<Curve[]>
    {
        public Component_ProjectCurve()
          : base("Project Curve", "Project",
              "Project a curve onto a Brep.",
              "Curve", "Util")
        { }

        protected override void RegisterInputParams(GH_Component.GH_InputParamManager pManager)
        {
            pManager.AddCurveParameter("Curve", "C", "Curve to project", GH_ParamAccess.item);
            pManager.AddBrepParameter("Brep", "B", "Brep to project onto", GH_ParamAccess.item);
            // The Z-axis default is used when nothing is connected to this input.
            pManager.AddVectorParameter("Direction", "D", "Projection direction", GH_ParamAccess.item, Vector3d.ZAxis);
        }

        protected override void RegisterOutputParams(GH_Component.GH_OutputParamManager pManager)
        {
            pManager.AddCurveParameter("Curve", "C", "Projected curves", GH_ParamAccess.list);
        }

        private Curve[] Compute(Curve crv, Brep brep, Vector3d dir)
        {
            Curve[] projected = null;

            // A zero-length or unset vector defines no direction. The warning path returns null,
            // so nothing is output.
            if (dir.IsZero | !dir.IsValid)
            {
                AddRuntimeMessage(GH_RuntimeMessageLevel.Warning, "Projection vector is invalid");
            }
            else
            {
                // ProjectToBrep can return several pieces, for example where the Brep is hit in
                // separate places. They are passed on unchanged.
                projected = Curve.ProjectToBrep(crv, brep, dir, GH_Component.DocumentTolerance());
            }

            return projected;
        }

        protected override void SolveInstance(IGH_DataAccess DA)
        {
            if (InPreSolve)
            {
                Curve crv = null;
                Brep brep = null;
                var dir = Vector3d.Unset;
                System.Threading.Tasks.Task<Curve[]> task = null;

                if (DA.GetData(0, ref crv) && DA.GetData(1, ref brep) && DA.GetData(2, ref dir))
                {
                    task = System.Threading.Tasks.Task.Run(() => { return Compute(crv, brep, dir); }, CancelToken);
                }

                // One task is added per iteration, and it is null when any input is missing.
                TaskList.Add(task);
                return;
            }

            if (!GetSolveResults(DA, out Curve[] curve))
            {
                Curve crv = null;
                Brep brep = null;
                var dir = Vector3d.Unset;

                if (!DA.GetData(0, ref crv)) return;
                if (!DA.GetData(1, ref brep)) return;
                if (!DA.GetData(2, ref dir)) return;

                curve = Compute(crv, brep, dir);
            }

            // A null result, such as from an invalid direction, leaves the output unset.
            if (curve != null)
            {
                DA.SetDataList(0, curve);
            }
        }

        public override GH_Exposure Exposure => GH_Exposure.secondary | GH_Exposure.obscure;
        public override Guid ComponentGuid => new Guid("{D7EE52FF-89B8-4d1a-8662-3E0DD391D0AF}");
        protected override System.Drawing.Bitmap Icon => Properties.Resources.Project_24x24;
    }
}
