/*
 * Reports the area and area centroid of a single piece of geometry, working through Grasshopper's
 * task-capable component pattern. SolveInstance runs twice per solution when multithreading is on:
 * first, in the pre-solve pass, it queues a Compute task for each input item; then, in the output
 * pass, it collects that task's SolveResults. If no queued result is available, it calls Compute
 * directly on the same thread. Compute sorts the input into a Brep, mesh or curve, or it handles
 * circles and rectangles in closed form. It returns null whenever no result should be written, and
 * then both outputs stay empty for that item.
 */
using System;
using System.Drawing;
using System.Threading.Tasks;
using Grasshopper.Kernel;
using Grasshopper.Kernel.Types;
using Rhino.Geometry;

namespace SurfaceComponents.AnalysisComponents
{
    /// <summary>
    /// The generic argument ties the task list to SolveResults, so each queued task must produce
    /// one SolveResults or null.
    /// </summary>
    public class Component_AreaProperties_OBSOLETE : GH_TaskCapableComponent<Component_AreaProperties_OBSOLETE.SolveResults>
    {
        public Component_AreaProperties_OBSOLETE() : base("Area", "Area", "Solve area properties for breps, meshes and planar closed curves.", "Surface", "Analysis")
        {
        }

        protected override void RegisterInputParams(GH_InputParamManager pManager)
        {
            pManager.AddGeometryParameter("Geometry", "G", "Brep, mesh or planar closed curve for area computation", GH_ParamAccess.item);
        }

        protected override void RegisterOutputParams(GH_OutputParamManager pManager)
        {
            pManager.AddNumberParameter("Area", "A", "Area of geometry", GH_ParamAccess.item);
            pManager.AddPointParameter("Centroid", "C", "Area centroid of geometry", GH_ParamAccess.item);
        }

        /// <summary>
        /// Returns null without a message for a missing item. Curve, mesh and unsolvable inputs
        /// return null after adding a warning.
        /// </summary>
        public SolveResults Compute(IGH_GeometricGoo geometry)
        {
            if (geometry is null)
            {
                return null;
            }

            // At most one of these three is set below, because the type tests form an else-if
            // chain and the conversion fallback short-circuits.
            Brep brep = null;
            Mesh mesh = null;
            Curve crv = null;
            if (geometry is GH_Brep gH_Brep && gH_Brep.Value != null)
            {
                brep = gH_Brep.Value;
            }
            else if (geometry is GH_Surface gH_Surface && gH_Surface.Value != null)
            {
                brep = gH_Surface.Value;
            }
            else if (geometry is GH_Mesh gH_Mesh && gH_Mesh.Value != null)
            {
                mesh = gH_Mesh.Value;
            }
            else if (geometry is GH_Curve gH_Curve && gH_Curve.Value != null)
            {
                crv = gH_Curve.Value;
            }
            else if (geometry is GH_Circle gH_Circle)
            {
                Circle value = gH_Circle.Value;
                return new SolveResults(Math.PI * value.Radius * value.Radius, value.Center);
            }
            else if (geometry is GH_Rectangle gH_Rectangle)
            {
                var value2 = gH_Rectangle.Value;
                // Abs keeps the area positive even if the width times height product is negative,
                // for example 3 times -2 gives 6.
                return new SolveResults(Math.Abs(value2.Width * value2.Height), value2.Center);
            }
            else if (!GH_Convert.ToBrep(geometry, ref brep, GH_Conversion.Both) && !GH_Convert.ToCurve(geometry, ref crv, GH_Conversion.Both))
            {
                GH_Convert.ToMesh(geometry, ref mesh, GH_Conversion.Both);
            }

            AreaMassProperties areaMassProperties = null;
            if (crv != null)
            {
                // Open and non-planar curves are rejected before solving, with a warning. The
                // closed test comes first, so an open curve never reaches the planarity check.
                if (!crv.IsClosed)
                {
                    AddRuntimeMessage(GH_RuntimeMessageLevel.Warning, "Curve must be closed for Area calculation");
                    return null;
                }
                if (!crv.IsPlanar(DocumentTolerance()))
                {
                    AddRuntimeMessage(GH_RuntimeMessageLevel.Warning, "Curve must be planar for Area calculation");
                    return null;
                }
                areaMassProperties = AreaMassProperties.Compute(crv, DocumentTolerance());
            }
            if (mesh != null)
            {
                // The flags request the area and first moments, which are enough for the centroid,
                // and skip the second moments and product moments.
                areaMassProperties = AreaMassProperties.Compute(mesh, true, true, false, false);
            }
            if (brep != null)
            {
                areaMassProperties = AreaMassProperties.Compute(brep, true, true, false, false);
            }
            if (areaMassProperties == null)
            {
                AddRuntimeMessage(GH_RuntimeMessageLevel.Warning, "Area properties could not be solved.");
                return null;
            }
            return new SolveResults(Math.Abs(areaMassProperties.Area), areaMassProperties.Centroid);
        }

        protected override void SolveInstance(IGH_DataAccess DA)
        {
            // Pre-solve pass: the input is read and a task is queued, but no output is set until
            // the next pass.
            if (InPreSolve)
            {
                IGH_GeometricGoo geometry = null;
                DA.GetData(0, ref geometry);
                base.TaskList.Add(Task.Run(() => Compute(geometry), base.CancelToken));
            }
            else
            {
                SolveResults result = null;
                // GetSolveResults fails when no task result exists for this iteration. In that
                // case the input is read again and solved synchronously, and a missing input ends
                // the iteration with no output.
                if (!GetSolveResults(DA, out result))
                {
                    IGH_GeometricGoo geometry2 = null;
                    if (!DA.GetData(0, ref geometry2))
                    {
                        return;
                    }
                    result = Compute(geometry2);
                }
                if (result != null)
                {
                    DA.SetData(0, result.Area);
                    DA.SetData(1, result.Centroid);
                }
            }
        }
        #region "additional stuff"

        public override GH_Exposure Exposure
        {
            // Hidden keeps the component off the toolbar while saved definitions that already
            // contain it still load.
            get { return Grasshopper.Kernel.GH_Exposure.hidden; }
        }

        public override Guid ComponentGuid
        {
            // Saved definitions find this component by this GUID, so changing it would stop
            // existing files from loading it.
            get { return new Guid("{2E205F24-9279-47b2-B414-D06DCD0B21A7}"); }
        }

        protected override Bitmap Icon
        {
            get { return My.Resources.Resources.AreaProperties_24x24; }
        }
        #endregion
        /// <summary>
        /// Immutable pair of area and centroid handed from a task to the output pass. Its fields
        /// are set only in the constructor.
        /// </summary>
        public class SolveResults
        {
            private double _Area;
            private Point3d _Centroid;
            public SolveResults(double area, Point3d centroid)
            {
                _Area = area;
                _Centroid = centroid;
            }

            public double Area
            {
                get { return _Area; }
            }

            public Point3d Centroid
            {
                get { return _Centroid; }
            }
        }

    }
}
