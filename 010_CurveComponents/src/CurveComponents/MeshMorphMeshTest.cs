using Grasshopper.Kernel;
using Rhino.Geometry.Morphs;
using Rhino;
using System;
using Rhino.Geometry;

namespace CurveComponents
{
    public class MeshMorphMeshTest : GH_Component
    {
        /// <summary>
        /// The morph and the mesh it was built for are cached together so later solves can apply a
        /// new target without rebuilding.
        /// </summary>
        MeshMorphMesh mmm;
        Mesh meshToMorph;

        public MeshMorphMeshTest()
          : base("MMMcpp", "MMMcpp",
              "MeshMorphMesh new function test",
              "Transform", "Morph")
        {
        }

        public override GH_Exposure Exposure => GH_Exposure.hidden;

        public override Guid ComponentGuid
        {
            get { return new Guid("{22B30609-8B3E-43E5-8A41-E32FCB8A9715}"); }
        }

        protected override void RegisterInputParams(GH_InputParamManager pManager)
        {
            pManager.AddMeshParameter("Mesh to morph", "M", "The mesh which will be morphed", GH_ParamAccess.item);
            pManager.AddMeshParameter("Reference cage mesh", "R", "Reference cage mesh", GH_ParamAccess.item);
            pManager.AddMeshParameter("Target cage mesh", "T", "Target cage mesh", GH_ParamAccess.item);
            pManager.AddBooleanParameter("Recalc weights", "W", "When true, the weights are recalculated. If only the target mesh is being changed this is not needed.", GH_ParamAccess.item, false);
        }

        protected override void RegisterOutputParams(GH_OutputParamManager pManager)
        {
            pManager.AddMeshParameter("Morphed mesh", "M", "The resulting morphed mesh", GH_ParamAccess.item);
        }

        protected override void SolveInstance(IGH_DataAccess DA)
        {
            // get recalc boolean 
            bool recalc = true;
            DA.GetData(3, ref recalc);

            // mmm is null on the first solve, so a build happens even when recalc is false;
            // afterwards inputs 0 and 1 are read only when recalc is true.
            if (recalc || mmm == null) {
                Mesh referenceMesh = new Mesh();
                Mesh inputMesh = new Mesh();

                if (!DA.GetData(0, ref inputMesh)) return;

                if (!DA.GetData(1, ref referenceMesh)) return;
                // The reference cage is triangulated before the morph is built from it; the target
                // mesh is not, so its vertex list is expected to line up with the reference cage.
                referenceMesh.Faces.ConvertQuadsToTriangles();

                mmm = new MeshMorphMesh(referenceMesh, inputMesh);
                meshToMorph = inputMesh;
            }

            Mesh newMesh = new Mesh();

            Mesh targetMesh = new Mesh();
            if (!DA.GetData(2, ref targetMesh)) return;
            
            // The target vertex array is passed on every solve, so only the target can change
            // without recomputing; newMesh is filled by Apply.
            mmm.Apply(targetMesh.Vertices.ToPoint3dArray(), meshToMorph, newMesh);

            DA.SetData(0, newMesh);
        }
    }
}
