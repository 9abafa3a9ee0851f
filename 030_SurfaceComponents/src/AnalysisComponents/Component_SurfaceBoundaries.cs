/*
 * Extracts the outer boundary of a Brep as joined curves. Boundaries lazily yields one copy of
 * each naked edge, oriented to follow its trim on the face. SolveInstance passes that sequence
 * straight into JoinCurves at document tolerance, so the edges are enumerated only while joining
 * and are merged into as few curves as the tolerance allows.
 */
using System;
using System.Collections.Generic;
using Grasshopper.Kernel.Types;
using Rhino.Geometry;

namespace SurfaceComponents.AnalysisComponents
{
    public class Component_SurfaceBoundaries : Grasshopper.Kernel.GH_Component
    {
        public Component_SurfaceBoundaries() : base("Surface Boundaries", "SrfBnd", "Find the boundaries of a Surface", "Surface", "Analysis")
        {
        }

        public override Grasshopper.Kernel.GH_Exposure Exposure
        {
            get { return Grasshopper.Kernel.GH_Exposure.obscure | Grasshopper.Kernel.GH_Exposure.secondary; }
        }

        public override Guid ComponentGuid
        {
            get { return new Guid("{BB0C1104-CBCA-4952-A9D4-D28453A2941F}"); }
        }

        protected override System.Drawing.Bitmap Icon
        {
            get { return My.Resources.Resources.SrfBoundaries_24x24; }
        }
        protected override void RegisterInputParams(Grasshopper.Kernel.GH_Component.GH_InputParamManager pManager)
        {
            pManager.AddBrepParameter("Surface", "S", "Surface for boundary extraction", Grasshopper.Kernel.GH_ParamAccess.item);
        }

        protected override void RegisterOutputParams(Grasshopper.Kernel.GH_Component.GH_OutputParamManager pManager)
        {
            pManager.AddCurveParameter("Boundaries", "Bn", "Boundary curves.", Grasshopper.Kernel.GH_ParamAccess.list);
        }

        /// <summary>
        /// Yields nothing for a Brep with no naked edges, such as a closed solid, so the output
        /// list is then empty.
        /// </summary>
        private static IEnumerable<Rhino.Geometry.Curve> Boundaries(Brep brep)
        {
            foreach (BrepEdge iedge in brep.Edges)
            {
                if (iedge.Valence != EdgeAdjacency.Naked)
                {
                    continue;
                }

                Curve crv = iedge.DuplicateCurve();
                // A naked edge has one trim, so the first trim index identifies the face loop that
                // owns the edge.
                BrepTrim trim = brep.Trims[iedge.TrimIndices()[0]];
                // The copy is flipped when exactly one of the two flags is set. Both set, or
                // neither set, cancel out and leave the edge direction as it is.
                if (trim.IsReversed() != trim.Face.OrientationIsReversed)
                {
                    crv.Reverse();
                }

                yield return crv;
            }
        }

        protected override void SolveInstance(Grasshopper.Kernel.IGH_DataAccess DA)
        {
            GH_Brep gH_Brep = null;
            // The input parameter is a Brep even though it is labelled Surface, so polysurfaces
            // are accepted as well.
            if (DA.GetData(0, ref gH_Brep) && gH_Brep is object)
            {
                // Passing true preserves the directions chosen in Boundaries, so JoinCurves only
                // joins end to start and never reverses a segment to make a join.
                DA.SetDataList(0, Curve.JoinCurves(Boundaries(gH_Brep.Value), DocumentTolerance(), true));
            }
        }
    }
}
