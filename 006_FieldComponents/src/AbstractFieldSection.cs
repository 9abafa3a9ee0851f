/*
 * Draws a cross-section of a field as a vertex-colored mesh over a rectangle, leaving the coloring
 * to subclasses. SolveInstance reads the field, the rectangle and a sample count. ComputeWH then
 * picks grid divisions that follow the rectangle's proportions and reach the sample count. The
 * mesh is built with those divisions, every vertex is painted white, and the mesh goes to
 * PopulateMesh before it is output.
 */
using System;
using System.Drawing;

using Rhino.Geometry;

using Grasshopper.Kernel;
using Grasshopper.Kernel.Data;
using Grasshopper.Kernel.Types;

using Rhino.Display;
using Rhino.Collections;
using System.Linq;

namespace FieldComponents
{
    public abstract class AbstractFieldSection : GH_Component
    {
        /// <summary>
        /// Called after the mesh is built and whitened, so implementations can set per-vertex
        /// colors from the field and read any extra inputs through DA.
        /// </summary>
        protected abstract void PopulateMesh(GH_Field field, Mesh mesh, IGH_DataAccess DA);

        public AbstractFieldSection(string name, string nickname, string description)
          : base(name, nickname, description, "Vector", "Field")
        {
        }

        public override GH_Exposure Exposure { get { return GH_Exposure.quarternary | GH_Exposure.obscure; } }

        protected override void RegisterInputParams(GH_InputParamManager pManager)
        {
            pManager.AddFieldParameter("Field", "F", "Field to evaluate", GH_ParamAccess.item);
            pManager.AddRectangleParameter("Section", "S", "Rectangle describing section", GH_ParamAccess.item);
            pManager.AddIntegerParameter("Samples", "N", "Section sample count indicator", GH_ParamAccess.item, 1000);
        }

        protected override void RegisterOutputParams(GH_OutputParamManager pManager)
        {
            pManager.AddMeshParameter("Display", "D", "Section display mesh", GH_ParamAccess.item);
        }

        /// <summary>
        /// Splits count into u by v divisions so that u over v is close to width over height and u
        /// times v is at least count. Example: a 10 by 5 rectangle with count 1000 gives p = 2 and
        /// f = 22.36, so u = 44 and v = 22; 968 falls short, so v grows to 23, giving 1012.
        /// </summary>
        public static void ComputeWH(Rectangle3d rec, int count, out int u, out int v)
        {
            u = 0; v = 0;

            count = Math.Max(count, 2);
            double x = Math.Abs(rec.Width);
            double y = Math.Abs(rec.Height);

            // A zero-size rectangle gets one cell, and a zero width or height puts every sample
            // along the other side; these early returns skip the minimum of 2 applied at the end.
            if (x == 0.0 && y == 0.0)
            {
                u = 1;
                v = 1;
                return;
            }

            else if (x == 0.0)
            {
                u = 1;
                v = count;
                return;
            }

            else if (y == 0.0)
            {
                u = count;
                v = 1;
                return;
            }

            double p = (x / y);
            double f = Math.Sqrt((double)count / p);

            u = (int)(f * p);
            v = (int)f;

            while(u * v < count)
            {
                if (u < v) u++;
                else v++;
            }

            u = Math.Max(u, 2);
            v = Math.Max(v, 2);
        }
        
        protected override void SolveInstance(IGH_DataAccess DA)
        {
            GH_Field field = null;
            if (!DA.GetData(0, ref field)) return;

            Rectangle3d rec = Rectangle3d.Unset;
            if (!DA.GetData(1, ref rec)) return;

            int count = 0;
            if (!DA.GetData(2, ref count)) return;
            if (count <= 0) this.AddRuntimeMessage(GH_RuntimeMessageLevel.Error, "A positive count is required");

            int u, v;
            ComputeWH(rec, count, out u, out v);

            // u divisions run along the rectangle's X interval and v along its Y interval, both in
            // the rectangle's own plane.
            Mesh mesh = Mesh.CreateFromPlane(rec.Plane, rec.X, rec.Y, u, v);
            mesh.VertexColors.CreateMonotoneMesh(Color.White);
            PopulateMesh(field, mesh, DA);

            DA.SetData(0, mesh);
        }
    }
}
