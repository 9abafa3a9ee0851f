using Grasshopper.Kernel;
using System;
using System.Collections.Generic;
using System.Linq;
using Grasshopper.Kernel.Types;
using Rhino.Geometry.Morphs;
using Rhino.Geometry;
using System.Drawing;
using Rhino;
using System.Threading.Tasks;
using Grasshopper.Kernel.Data;
using Grasshopper;

namespace CurveComponents
{
    public class MeshMorphObjects : GH_Component
    {
        class MeshCageMorphGeometry
        {
            double[][] weights;
            GeometryBase geometry;
            Mesh refMesh;
            Mesh targMesh;

            public MeshCageMorphGeometry(Mesh referenceMesh, Mesh targetMesh, GeometryBase geom, bool parallel)
            {
                geometry = geom;
                refMesh = referenceMesh;
                targMesh = targetMesh;

                if (geom is Mesh || geom is SubD || geom is PointCloud)
                {
                    Point3d[] vertsR;
                    if (geom is Mesh)
                    {
                        Mesh DupMesh = ((Mesh)geom).DuplicateMesh();
                        vertsR = DupMesh.Vertices.ToPoint3dArray();
                    }
                    else if (geom is PointCloud)
                    {
                        vertsR = ((PointCloud)geom).GetPoints();
                    }
                    else
                    {
                        Mesh DupMesh = Mesh.CreateFromSubDControlNet((SubD)geom);
                        vertsR = DupMesh.Vertices.ToPoint3dArray();
                    }
                    Point3d[] vertsC = referenceMesh.Vertices.ToPoint3dArray();
                    weights = new double[vertsR.Length][];

                    double tol = 1e-6;
                    Plane[] facePlanes = new Plane[referenceMesh.Faces.Count];
                    for (int i = 0; i < facePlanes.Length; i++)
                    {
                        var face = referenceMesh.Faces[i];
                        var pts = new Point3d[] { vertsC[face.A], vertsC[face.B], vertsC[face.C] };
                        facePlanes[i] = new Plane(pts[0], pts[1], pts[2]);
                    }

                    // Each point gets one weight per reference cage vertex; after normalising they
                    // sum to 1, so the morphed point is an affine combination of target cage
                    // vertices. Rows are written only by their own iteration, so the parallel loop
                    // needs no locking.
                    Parallel.For(0, vertsR.Length, i =>
                    {
                        double wSum = 0.0;
                        bool foundClosestFace = false;
                        weights[i] = new double[vertsC.Length];
                        for (int j = 0; j < facePlanes.Length; j++)
                        {
                            var face = referenceMesh.Faces[j];
                            var pts = new Point3d[] { vertsC[face.A], vertsC[face.B], vertsC[face.C] };

                            // A point lying within tol of a face plane and inside that triangle
                            // takes plain barycentric weights from that face alone and stops the
                            // face loop, because the angle-based formula below divides by
                            // near-zero terms for points on the cage surface.
                            if (Math.Abs(facePlanes[j].DistanceTo(vertsR[i])) < tol)
                            {
                                // Coplanar faces that do not contain the point are skipped without
                                // adding anything, and once a containing face is found the loop
                                // has already broken.
                                if (!foundClosestFace)
                                {
                                    Vector3d b0 = pts[1] - pts[0];
                                    Vector3d b1 = pts[2] - pts[0];
                                    Vector3d v2 = vertsR[i] - pts[0];
                                    double d00 = b0 * b0;
                                    double d01 = b0 * b1;
                                    double d11 = b1 * b1;
                                    double d20 = v2 * b0;
                                    double d21 = v2 * b1;
                                    // denom is zero for a degenerate triangle, which gives NaN or
                                    // infinite weights that fail the sign test below.
                                    double denom = d00 * d11 - d01 * d01;
                                    double v = (d11 * d20 - d01 * d21) / denom;
                                    double w = (d00 * d21 - d01 * d20) / denom;
                                    double u = 1.0 - v - w;

                                    // All three coordinates non-negative means the point is inside
                                    // or on the triangle; e.g. the centroid gives u = v = w = 1/3.
                                    if (u >= 0.0 && v >= 0.0 && w >= 0.0)
                                    {
                                        // Angle-based weights from faces visited earlier are
                                        // cleared so this face alone defines the row, and
                                        // wSum = 1 leaves it undivided later.
                                        Array.Clear(weights[i], 0, weights[i].Length);
                                        weights[i][face[0]] = u;
                                        weights[i][face[1]] = v;
                                        weights[i][face[2]] = w;
                                        wSum = 1.0;
                                        foundClosestFace = true;
                                        break;
                                    }
                                }
                            }
                            else if (!foundClosestFace)
                            {
                                Vector3d[] lambdaVectors = new Vector3d[3];
                                Vector3d[] edgePerp = new Vector3d[3];
                                Vector3d angleBisectors;
                                angleBisectors = new Vector3d();

                                for (int n = 0; n < 3; n++)
                                {
                                    lambdaVectors[n] = pts[n] - vertsR[i];
                                }

                                bool isTiny = false;
                                for (int n = 0; n < 3; n++)
                                {
                                    edgePerp[n] = Vector3d.CrossProduct(lambdaVectors[n], pts[(n + 1) % 3] - pts[n]);
                                    // A near-zero cross product means the point is nearly
                                    // collinear with this edge; the face is then left out rather
                                    // than divided by a tiny value.
                                    if (edgePerp[n].IsTiny(tol))
                                    {
                                        isTiny = true;
                                    }
                                    edgePerp[n].Unitize();
                                    // Each edge adds half the angle it subtends at the point,
                                    // along the unit normal of the plane through the point and
                                    // that edge.
                                    angleBisectors += 0.5 * Vector3d.VectorAngle(lambdaVectors[n], lambdaVectors[(n + 1) % 3]) * edgePerp[n];
                                }

                                if (!isTiny)
                                {
                                    for (int n = 0; n < 3; n++)
                                    {
                                        // Edge n is opposite vertex (n + 2) % 3, so its weight
                                        // goes to that vertex; the denominator is the distance
                                        // from that vertex to the edge plane.
                                        double w_i = (edgePerp[n] * angleBisectors) / (edgePerp[n] * lambdaVectors[(n + 2) % 3]);
                                        weights[i][face[(n + 2) % 3]] += w_i;
                                        wSum += w_i;
                                    }
                                }
                            }
                        }
                        // If every face was skipped wSum stays 0 and this division leaves NaN or
                        // infinite weights for the point.
                        for (int j = 0; j < vertsC.Length; j++)
                        {
                            weights[i][j] /= wSum;
                        }
                    });
                }
            }

            /// <summary>
            /// tol is used only for NURBS and other types morphed by MeshCageMorph; Mesh, SubD and
            /// PointCloud reuse the cached weights and ignore it.
            /// </summary>
            public GeometryBase ApplyMorph(Point3d[] targetMeshVerts, double tol)
            {
                if (geometry is Mesh)
                {
                    Mesh DupMesh = ((Mesh)geometry).DuplicateMesh();
                    Point3d[] newVerts = new Point3d[DupMesh.Vertices.Count];
                    Parallel.For(0, DupMesh.Vertices.Count, i =>
                    {
                        // targetMeshVerts must have the same vertex count and order as the
                        // reference cage, since weights are indexed by reference vertex.
                        for (int j = 0; j < targetMeshVerts.Length; j++)
                        {
                            newVerts[i] += targetMeshVerts[j] * weights[i][j];
                        }
                    });

                    // Only positions are replaced; faces keep their indices, so the topology
                    // matches the input mesh.
                    DupMesh.Vertices.Clear();
                    DupMesh.Vertices.AddVertices(newVerts);

                    return DupMesh;
                }

                if (geometry is SubD)
                {
                    // The control net is rebuilt here so its vertex order matches the one the
                    // weights were computed on.
                    Mesh subdMesh = Mesh.CreateFromSubDControlNet((SubD)geometry);
                    Point3d[] newVerts = new Point3d[subdMesh.Vertices.Count];
                    Parallel.For(0, subdMesh.Vertices.Count, i =>
                    {
                        for (int j = 0; j < targetMeshVerts.Length; j++)
                        {
                            newVerts[i] += targetMeshVerts[j] * weights[i][j];
                        }
                    });

                    subdMesh.Vertices.Clear();
                    subdMesh.Vertices.AddVertices(newVerts);

                    return SubD.CreateFromMesh(subdMesh);

                }

                if (geometry is PointCloud)
                {
                    PointCloud geomPC = (PointCloud)geometry;
                    int n = geomPC.Count;

                    Point3d[] newVerts = new Point3d[n];

                    Parallel.For(0, n, i =>
                    {
                        for (int j = 0; j < targetMeshVerts.Length; j++)
                        {
                            newVerts[i] += targetMeshVerts[j] * weights[i][j];
                        }
                    });

                    PointCloud newPointCloud = new PointCloud();
                    // Colors are kept by index because the morph changes positions only, never the
                    // point count or order.
                    if (geomPC.ContainsColors)
                    {
                        newPointCloud.AddRange(newVerts, geomPC.GetColors());
                    }
                    else
                    {
                        newPointCloud.AddRange(newVerts);
                    }

                    return newPointCloud;
                }

                // Breps and any other geometry carry no cached weights and are morphed from the
                // reference and target meshes captured when the weights were built.
                if (geometry is Brep)
                {
                    MeshCageMorph cm = new MeshCageMorph(refMesh, targMesh);
                    cm.Tolerance = tol;
                    Brep newBrep = (Brep)geometry.Duplicate();
                    cm.PerformGeometryMorph(newBrep);

                    return newBrep;
                }
                else
                {
                    MeshCageMorph cm = new MeshCageMorph(refMesh, targMesh);
                    cm.Tolerance = tol;
                    GeometryBase newGeometry = geometry.Duplicate();
                    cm.PerformGeometryMorph(newGeometry);

                    return newGeometry;
                }
            }
        }

        /// <summary>
        /// Cached per-item morphs and the input tree shape; both are reused while weights are not
        /// recalculated, so changes to the geometry or reference input are ignored until W is true.
        /// </summary>
        List<MeshCageMorphGeometry> mcmg;
        GH_Structure<IGH_GeometricGoo> tree;

        public MeshMorphObjects()
          : base("Mesh Cage", "MCM",
              "Mesh cage morph",
              "Transform", "Morph")
        {
        }

        public override Guid ComponentGuid
        {
            get { return new Guid("{8C48182C-5909-4784-8FEE-0416DDB0191C}"); }
        }

        protected override Bitmap Icon => Properties.Resources.MeshCageMorph_24x24;

        protected override void RegisterInputParams(GH_InputParamManager pManager)
        {
            pManager.AddGeometryParameter("Geometry to morph", "G", "The geometry which will be morphed", GH_ParamAccess.tree);
            pManager.AddMeshParameter("Reference cage mesh", "R", "Reference cage mesh", GH_ParamAccess.item);
            pManager.AddMeshParameter("Target cage mesh", "T", "Target cage mesh", GH_ParamAccess.item);
            pManager.AddNumberParameter("Tolerance", "tol", "tolerance value to use when morphing NURBS objects", GH_ParamAccess.item, 1.0);
            // Defaults to false, so after the first solve the cached weights are reused unless
            // this is set.
            pManager.AddBooleanParameter("Recalculate weights", "W", "When true, the weights are recalculated. If the geometry being morphed is a Mesh, SubD or PointCloud and only the target mesh is being changed this is not needed.", GH_ParamAccess.item, false);
        }

        protected override void RegisterOutputParams(GH_OutputParamManager pManager)
        {
            pManager.AddGeometryParameter("Morphed Geometry", "G", "The resulting morphed geometry", GH_ParamAccess.tree);
        }

        protected override void SolveInstance(IGH_DataAccess DA)
        {
            bool parallel = true;

            Mesh targetMesh = new Mesh();
            if (!DA.GetData(2, ref targetMesh)) return;

            bool willRecalc = true;
            DA.GetData(4, ref willRecalc);

            // mcmg is null on the first solve, which forces a build even when W is false.
            if (willRecalc || mcmg == null)
            {
                if (!DA.GetDataTree(0, out GH_Structure<IGH_GeometricGoo> inputTree)) return;
                // The tree is copied so later solves can restore the branch layout without reading
                // input 0 again.
                tree = inputTree.ShallowDuplicate();
                List<IGH_GeometricGoo> geometry = inputTree.FlattenData();

                mcmg = new List<MeshCageMorphGeometry>();

                Mesh referenceMesh = new Mesh();
                if (!DA.GetData(1, ref referenceMesh)) { mcmg = null; return; }
                // The weight code reads only face vertices A, B and C, so quads must be split into
                // triangles first.
                referenceMesh.Faces.ConvertQuadsToTriangles();

                for (int i = 0; i < geometry.Count; i++)
                {
                    IGH_GeometricGoo gg = geometry[i].DuplicateGeometry();
                    GeometryBase g;

                    if (gg is GH_Brep brep)
                    {
                        g = brep.Value;
                    }
                    else if (gg is GH_Mesh mesh)
                    {
                        g = mesh.Value;
                    }
                    else if (gg is GH_SubD subd)
                    {
                        g = subd.Value;
                    }
                    else if (gg is GH_PointCloud pc)
                    {
                        g = pc.Value;
                    }
                    else
                    {
                        g = GH_Convert.ToGeometryBase(gg);
                    }

                    // Items that cannot be converted keep a null entry, so newGeo stays aligned
                    // with the tree for the regrouping below.
                    if (g != null)
                    {
                        mcmg.Add(new MeshCageMorphGeometry(referenceMesh, targetMesh, g, parallel));
                    }
                    else
                    {
                        mcmg.Add(null);
                    }
                }
            }

            double tol = 1.0;
            DA.GetData(3, ref tol);

            Point3d[] targetVerts = targetMesh.Vertices.ToPoint3dArray();

            List<GeometryBase> newGeo = new List<GeometryBase>();
            for (int i = 0; i < mcmg.Count; i++)
            {
                newGeo.Add(mcmg[i]?.ApplyMorph(targetVerts, tol));
            }

            // get old tree structure and populate new tree with morphed geometry
            var newTree = new DataTree<GeometryBase>();
            // newGeo is in flattened order, so branch counts from the stored tree place each
            // result back at its original path.
            int k = 0;
            for (int j = 0; j < tree.Branches.Count; j++)
            {
                int n = tree.Branches[j].Count;
                var addList = new List<GeometryBase>();
                for (int i = 0; i < n; i++)
                {
                    addList.Add(newGeo[k]);
                    k++;
                }
                newTree.AddRange(addList, tree.Paths[j]);
            }

            DA.SetDataTree(0, newTree);
        }
    }
}
