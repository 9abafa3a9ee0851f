/*
 * Lists the control points of a surface after converting it to NURBS form. For each control point
 * it outputs the location, the weight and the Greville parameter point, plus the counts in U and
 * V. The three lists are filled in one nested loop, so entries with the same index in each list
 * describe the same control point. Surfaces with no NURBS form produce a warning and no outputs.
 */
using Grasshopper.Kernel;
using Rhino.Geometry;
using System;
using System.Collections.Generic;

namespace SurfaceComponents.AnalysisComponents
{
    public class Component_SurfacePoints : GH_Component
    {
        public Component_SurfacePoints() : base("Surface Points", "SrfPt", "Get the control-points of a Nurbs Surface", "Surface", "Analysis")
        {
        }

        public override GH_Exposure Exposure
        {
            get { return GH_Exposure.obscure | GH_Exposure.secondary; }
        }

        public override Guid ComponentGuid
        {
            get { return new Guid("{15128198-399D-4d6c-9586-1F65DB3CE7BF}"); }
        }

        protected override System.Drawing.Bitmap Icon
        {
            get { return My.Resources.Resources.SurfacePoints_24x24; }
        }

        protected override void RegisterInputParams(GH_InputParamManager pManager)
        {
            pManager.AddSurfaceParameter("Surface", "S", "Surface for control-point extraction", GH_ParamAccess.item);
        }

        protected override void RegisterOutputParams(GH_OutputParamManager pManager)
        {
            pManager.AddPointParameter("Points", "P", "Control point locations", GH_ParamAccess.list);
            pManager.AddNumberParameter("Weights", "W", "Control point weights", GH_ParamAccess.list);
            pManager.AddPointParameter("Greville", "G", "Greville uv points", GH_ParamAccess.list);
            pManager.AddIntegerParameter("U Count", "U", "Number of points along U direction", GH_ParamAccess.item);
            pManager.AddIntegerParameter("V Count", "V", "Number of points along V direction", GH_ParamAccess.item);

            // Output 2 holds uv parameters stored as points with z = 0, and hiding it stops them
            // from previewing as if they were model-space points.
            pManager.HideParameter(2); //Finalize parameter visibilities
        }

        protected override void SolveInstance(IGH_DataAccess DA)
        {
            Surface surface = null;
            if (DA.GetData(0, ref surface) && surface != null)
            {
                // Conversion returns null when there is no NURBS representation. That case is
                // reported as a warning rather than an error.
                NurbsSurface nurbs = surface.ToNurbsSurface();
                if (nurbs == null)
                {
                    this.AddRuntimeMessage(GH_RuntimeMessageLevel.Warning, "Surface does not have a Nurbs representation");
                    return;
                }

                List<Grasshopper.Kernel.Types.GH_Point> points = new List<Grasshopper.Kernel.Types.GH_Point>();
                List<Grasshopper.Kernel.Types.GH_Number> weights = new List<Grasshopper.Kernel.Types.GH_Number>();
                List<Grasshopper.Kernel.Types.GH_Point> greville = new List<Grasshopper.Kernel.Types.GH_Point>();
                // The counts are read once and reused both for the loop bounds and for the U and V
                // outputs, so the lists always hold u_count times v_count entries.
                int u_count = nurbs.Points.CountU;
                int v_count = nurbs.Points.CountV;
                // U is the outer loop and V the inner loop, so the flat lists are U-major: the
                // point at (ui, vi) sits at index ui * v_count + vi. For example, on a 3 by 4
                // grid, (1, 2) is at index 6.
                for (int ui = 0, loopTo = unchecked(u_count - 1); ui <= loopTo; ui = unchecked(ui + 1))
                {
                    for (int vi = 0, loopTo1 = unchecked(v_count - 1); vi <= loopTo1; vi = unchecked(vi + 1))
                    {
                        ControlPoint cp = nurbs.Points.GetControlPoint(ui, vi);
                        Point2d g = nurbs.Points.GetGrevillePoint(ui, vi);
                        points.Add(new Grasshopper.Kernel.Types.GH_Point(cp.Location));
                        weights.Add(new Grasshopper.Kernel.Types.GH_Number(cp.Weight));
                        // The Greville point is a surface parameter pair, so it is stored with X
                        // as u, Y as v and z fixed at 0.
                        greville.Add(new Grasshopper.Kernel.Types.GH_Point(new Point3d(g.X, g.Y, 0)));
                    }
                }
                DA.SetDataList(0, points);
                DA.SetDataList(1, weights);
                DA.SetDataList(2, greville);
                // The counts let downstream components turn the flat lists back into a grid of
                // V-sized rows.
                DA.SetData(3, u_count);
                DA.SetData(4, v_count);
            }
        }
    }
}
