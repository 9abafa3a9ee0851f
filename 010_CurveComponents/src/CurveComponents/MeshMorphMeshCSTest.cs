/*
 * Deforms a mesh with a cage. Each vertex of the mesh to morph is written as a weighted sum of the
 * reference cage's vertices. The morph then puts the target cage's vertices in their place under
 * the same weights. SolveInstance keeps a MeshCageMorphMesh in a field between solves, so the
 * costly weight pass runs only on the first solve or when the W input is true. Every later solve
 * just applies the stored weights to the current target vertices. The P input picks serial loops
 * or Parallel.For for both passes.
 */
using System;
using System.Linq;
using Rhino.Geometry;
using Grasshopper.Kernel;
using Grasshopper.Kernel.Types;
using System.Threading.Tasks;


namespace CurveComponents
{
    public class MeshMorphMeshCSTest : GH_Component
    {
        /// <summary>
        /// Cached weights and working mesh from the last weight pass; null until the first solve
        /// builds them.
        /// </summary>
        MeshCageMorphMesh mmm;
        /// <summary>
        /// Read only when the weights are rebuilt, so a new M input has no effect until W is true.
        /// </summary>
        Mesh meshToMorph;
        public MeshMorphMeshCSTest() : base("MMMcs", "MMMcs", "MeshMorphMesh new function test, c# comparison", "Transform", "Morph")
        {
        }
        public override GH_Exposure Exposure => GH_Exposure.hidden;

        public override Guid ComponentGuid => new Guid("{4C4F3756-0500-4114-B76C-3F8097C95DFD}");

        protected override void RegisterInputParams(GH_Component.GH_InputParamManager pManager)
        {
            pManager.AddMeshParameter("Mesh to morph", "M", "The mesh which will be morphed", GH_ParamAccess.item);
            pManager.AddMeshParameter("Reference cage mesh", "R", "Reference cage mesh", GH_ParamAccess.item);
            pManager.AddMeshParameter("Target cage mesh", "T", "Target cage mesh", GH_ParamAccess.item);
            pManager.AddBooleanParameter("Recalc weights", "W", "When true, the weights are recalculated. If only the target mesh is being changed this is not needed.", GH_ParamAccess.item, false);
            pManager.AddBooleanParameter("Parallel", "P", "Use TPL", GH_ParamAccess.item, false);
        }
        protected override void RegisterOutputParams(GH_Component.GH_OutputParamManager pManager)
        {
            pManager.AddMeshParameter("Morphed mesh", "M", "The resulting morphed mesh", GH_ParamAccess.item);
        }

        protected override void SolveInstance(IGH_DataAccess DA)
        {
            // value to switch parallel/serial execution
            bool par = false;
            // Both return values are ignored, so a failed read keeps the starting value: serial
            // execution for P, and a forced weight rebuild for W, since rw starts true.
            DA.GetData(4, ref par);

            // value to switch weight recalculation
            var rw = true;
            DA.GetData(3, ref rw);

            // first pass, create the MeshCageMorph class and calc the weights from the reference cage
            if (rw || mmm == null)
            {
                // The mesh to morph and the reference cage are read only here; if either is
                // missing the solve ends and mmm keeps its previous weights.
                var refMesh = new Mesh();
                meshToMorph = new Mesh();
                if (!DA.GetData(0, ref meshToMorph)) return;
                if (!DA.GetData(1, ref refMesh)) return;
                mmm = new MeshCageMorphMesh(refMesh, meshToMorph, par);
            }

            // end of first pass, bypass this section if the weights don't need to be recalculated
            var M = new Mesh();

            var targMesh = new Mesh();

            // The target cage is read on every solve. Its vertices must match the reference cage
            // in count and order, because ApplyMorph pairs target vertex j with weight column j,
            // which was built from reference vertex j.
            if (!DA.GetData(2, ref targMesh)) return;

            M = mmm.ApplyMorph( targMesh.Vertices.ToPoint3dArray(),par);


            DA.SetData(0, M);
        }

        /// <summary>
        /// Holds one weight row per vertex of the mesh to morph, each row with one column per
        /// reference cage vertex. It also holds a copy of that mesh whose vertices ApplyMorph
        /// overwrites.
        /// </summary>
        class MeshCageMorphMesh
        {
            double[][] weights;
            Mesh morphedMesh;

            public MeshCageMorphMesh( Mesh referenceMesh, Mesh meshToMorph, bool parallel)
            {
                // The input mesh is duplicated so morphing does not write into it; double
                // precision vertices keep the weighted sums at full precision.
                morphedMesh = meshToMorph.DuplicateMesh();
                morphedMesh.Vertices.UseDoublePrecisionVertices = true;

                var vertsR = referenceMesh.Vertices.ToPoint3dArray();
                var vertsC = meshToMorph.Vertices.ToPoint3dArray();

                weights = new double[vertsC.Length][];

                // Distance tolerance for treating a point as lying on a face plane and for
                // discarding near-zero edge normals.
                var tol = 0.000001;

                // precalc the face planes outside the main loop
                var facePlanes = new Plane[referenceMesh.Faces.Count];
                {
                    for (int i = 0; i < facePlanes.Length; i++)
                    {
                        var testMF = referenceMesh.Faces[i];
                        // Only corners A, B and C are used, so every face, quads included, is
                        // treated as the triangle through those three vertices.
                        var facePts = new Point3d[] { vertsR[testMF.A], vertsR[testMF.B], vertsR[testMF.C] };
                        facePlanes[i] = new Plane(facePts[0], facePts[1], facePts[2]);
                    }
                }

                // The serial and parallel branches compute the same rows; the serial branch
                // returns when done, so the parallel code runs only when parallel is true.
                if (!parallel)
                {
                    //i is the vertex index in the current cage mesh and the index of its weights in the weight collection
                    for (int i = 0; i < vertsC.Length; i++)
                    {
                        double sumOfWeight = 0.0;
                        bool meshPointIsOnMeshFace = false;
                        weights[i] = new double[vertsR.Length];


                        for (int j = 0; j < facePlanes.Length; j++)
                        {
                            var currentMF = referenceMesh.Faces[j];
                            var pts = new Point3d[] { vertsR[currentMF.A], vertsR[currentMF.B], vertsR[currentMF.C] };

                            // A point within tol of a face plane is tested for lying inside that
                            // triangle; once such a face is found the row is final and the face
                            // loop stops.
                            if (Math.Abs(facePlanes[j].DistanceTo(vertsC[i])) < tol && !meshPointIsOnMeshFace)
                            {
                                Vector3d v0 = pts[1] - pts[0], v1 = pts[2] - pts[0], v2 = vertsC[i] - pts[0];
                                var d00 = v0 * v0;
                                var d01 = v0 * v1;
                                var d11 = v1 * v1;
                                var d20 = v2 * v0;
                                var d21 = v2 * v1;
                                var denom = d00 * d11 - d01 * d01;

                                // These are barycentric coordinates built from dot products; a
                                // point at the centroid gives fU = fV = fW = 1/3, and a point at
                                // corner B gives fV = 1 and the others 0.
                                var fV = (d11 * d20 - d01 * d21) / denom;
                                var fW = (d00 * d21 - d01 * d20) / denom;
                                var fU = 1.0 - fV - fW;
                                // A point in the plane but outside the triangle has a negative
                                // coordinate and moves to the next face, adding nothing for this
                                // one; the negated comparisons also reject NaN.
                                if (!(fU >= 0) || !(fV >= 0) || !(fW >= 0)) continue;
                                // On-face weights replace the whole row, so values added by
                                // earlier faces are cleared first.
                                weights[i] = new double[vertsR.Length];
                                // Indexing a face by 0, 1 and 2 gives its A, B and C vertex
                                // indices, matching pts; sumOfWeight is set to 1 so the final
                                // division leaves these weights as they are.
                                weights[i][currentMF[0]] = fU; weights[i][currentMF[1]] = fV; weights[i][currentMF[2]] = fW;
                                sumOfWeight = 1.0; meshPointIsOnMeshFace = true;
                                break;
                            }
                            //this loop does the expensive weight calculation for when the current point is not on the current cage mesh face plane
                            if (!meshPointIsOnMeshFace)
                            {
                                // For a point off the plane, each face adds weights to its three
                                // corners from the angles it subtends at the point, and these
                                // amounts accumulate over all faces before the row is normalised.
                                var normdot = new Vector3d[3];
                                var n = new Vector3d[3];
                                var normalSum = Vector3d.Zero;
                                bool exclude = false;
                                for (int k = 0; k < 3; k++)
                                {
                                    normdot[k] = pts[k] - vertsC[i];
                                }
                                for (int k = 0; k < 3; k++)
                                {
                                    // n[k] is the unit normal of the plane through the point and
                                    // the edge from corner k to corner k+1; normalSum adds half
                                    // the angle that edge subtends at the point, times that
                                    // normal.
                                    n[k] = Vector3d.CrossProduct(normdot[k], pts[(k + 1) % 3] - pts[k]);
                                    // If the point lies on the line of an edge this cross product
                                    // is near zero, and the whole face is skipped.
                                    if (n[k].IsTiny(tol)) exclude = true;
                                    n[k].Unitize();
                                    normalSum += 0.5 * Vector3d.VectorAngle(normdot[k], normdot[(k + 1) % 3]) * n[k];
                                }
                                if (!exclude)
                                {
                                    for (int k = 0; k < 3; k++)
                                    {
                                        // Edge k is opposite corner (k+2) mod 3, so the projection
                                        // of normalSum on n[k], divided by that corner's offset
                                        // along n[k], becomes that corner's weight; e.g. k = 0
                                        // feeds corner C.
                                        double total = n[k] * normalSum / (n[k] * normdot[(k + 2) % 3]);

                                        weights[i][currentMF[(k + 2) % 3]] += total;
                                        sumOfWeight += total;
                                    }
                                }

                            }
                        }
                        // Dividing by the accumulated sum makes each row add up to 1; a row that
                        // no face contributed to has a sum of zero and divides 0 by 0.
                        for (int o = 0; o < vertsR.Length; o++)
                        {
                            weights[i][o] /= sumOfWeight;
                        }

                    }
                    return;
                }

                //this is the parallel code for calculating the weights

                Parallel.For(0, vertsC.Length, delegate (int i)
                {


                    //i is the vertex index in the current cage mesh and the index of its weights in the weight collection

                    double sumOfWeight = 0.0;
                    // Each iteration writes only row i of weights and otherwise reads the shared
                    // vertex arrays, face planes and reference mesh; the body repeats the serial
                    // loop step for step.
                    bool meshPointIsOnMeshFace = false;
                    weights[i] = new double[vertsR.Length];


                    for (int j = 0; j < facePlanes.Length; j++)
                    {
                        var currentMF = referenceMesh.Faces[j];
                        var pts = new Point3d[] { vertsR[currentMF.A], vertsR[currentMF.B], vertsR[currentMF.C] };

                        if (Math.Abs(facePlanes[j].DistanceTo(vertsC[i])) < tol && !meshPointIsOnMeshFace)
                        {

                            Vector3d v0 = pts[1] - pts[0], v1 = pts[2] - pts[0], v2 = vertsC[i] - pts[0];
                            var d00 = v0 * v0;
                            var d01 = v0 * v1;
                            var d11 = v1 * v1;
                            var d20 = v2 * v0;
                            var d21 = v2 * v1;
                            var denom = d00 * d11 - d01 * d01;

                            var fV = (d11 * d20 - d01 * d21) / denom;
                            var fW = (d00 * d21 - d01 * d20) / denom;
                            var fU = 1.0 - fV - fW;
                            if (!(fU >= 0) || !(fV >= 0) || !(fW >= 0)) continue;
                            weights[i] = new double[vertsR.Length];
                            weights[i][currentMF[0]] = fU; weights[i][currentMF[1]] = fV; weights[i][currentMF[2]] = fW;
                            sumOfWeight = 1.0; meshPointIsOnMeshFace = true;
                            break;
                        }
                        //this loop does the expensive weight calculation for when the current point is not on the current cage mesh face plane
                        if (!meshPointIsOnMeshFace)
                        {
                            var normdot = new Vector3d[3];
                            var n = new Vector3d[3];
                            var normalSum = Vector3d.Zero;
                            bool exclude = false;
                            for (int k = 0; k < 3; k++)
                            {
                                normdot[k] = pts[k] - vertsC[i];
                            }
                            for (int k = 0; k < 3; k++)
                            {

                                n[k] = Vector3d.CrossProduct(normdot[k], pts[(k + 1) % 3] - pts[k]);
                                if (n[k].IsTiny(tol)) exclude = true;
                                n[k].Unitize();
                                normalSum += 0.5 * Vector3d.VectorAngle(normdot[k], normdot[(k + 1) % 3]) * n[k];
                            }
                            if (!exclude)
                            {
                                for (int k = 0; k < 3; k++)
                                {
                                    double total = n[k] * normalSum / (n[k] * normdot[(k + 2) % 3]);

                                    weights[i][currentMF[(k + 2) % 3]] += total;
                                    sumOfWeight += total;
                                }
                            }

                        }
                    }

                    for (int o = 0; o < vertsR.Length; o++)
                    {
                        weights[i][o] /= sumOfWeight;
                    }


                });
            }
            /// <summary>
            /// Each morphed vertex i becomes the sum of target vertex j times weights[i][j]; for
            /// example, a row of 0.5, 0.5 and zeros places the vertex at the midpoint of target
            /// vertices 0 and 1.
            /// </summary>
            public Mesh ApplyMorph(Point3d[] targetMeshVerts, bool parallel)
            {
                if (!parallel)
                {
                    //i is the index of the vertex being morphed
                    for (int i = 0; i < morphedMesh.Vertices.Count; i++)
                    {
                        var pt = new Point3d();

                        //j is the index of the source vertex
                        for (int j = 0; j < targetMeshVerts.Length; j++)
                        {
                            pt += targetMeshVerts[j] * weights[i][j];
                        }
                        morphedMesh.Vertices.SetVertex(i, pt);
                    }
                    // Returns the cached mesh itself, changed in place, so every call edits and
                    // returns the same instance.
                    return morphedMesh;
                }


                // Each parallel iteration fills only its own slot of this array; Point3d slots
                // start at the origin, so the += sums begin from zero.
                var newVerts = new Point3d[morphedMesh.Vertices.Count];

                //parallel version of above loop
                Parallel.For(0, morphedMesh.Vertices.Count, delegate (int i)
                {
                    for (int j = 0; j < targetMeshVerts.Length; j++)
                    {
                        newVerts[i] += targetMeshVerts[j] * weights[i][j];
                    }
                });

                // Clearing the vertex list and refilling it with newVerts in index order keeps
                // every face pointing at the same vertex indices.
                morphedMesh.Vertices.Clear();
                morphedMesh.Vertices.AddVertices(newVerts);
                return morphedMesh;

            }




        }


    }

}
