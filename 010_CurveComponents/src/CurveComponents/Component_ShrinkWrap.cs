/*
 * Turns a list of Grasshopper geometry into one shrink-wrapped mesh. SolveInstance reads the
 * inputs and builds the same ShrinkWrapParameters on two paths. In the pre-solve pass it queues
 * Compute as a background task. In the normal pass it either collects that task's result or, if
 * there is none, calls Compute directly. Compute pulls meshes and point clouds from
 * MeshableObjects, which converts each supported input type and recurses into groups and block
 * instances. It shrink-wraps each point cloud on its own, then shrink-wraps every resulting mesh
 * together into the single output.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading.Tasks;

using Grasshopper.Kernel;
using Grasshopper.Kernel.Data;
using Grasshopper.Kernel.Types;
using Grasshopper.Rhinoceros;
using Grasshopper.Rhinoceros.Model;
using Grasshopper.Rhinoceros.Params;

using Rhino;
using Rhino.Display;
using Rhino.DocObjects;
using Rhino.Geometry;

namespace CurveComponents
{
    /// <summary>
    /// The generic argument is the result type that the task-capable base carries from the
    /// background task back to the output phase.
    /// </summary>
    public class Component_ShrinkWrap : GH_TaskCapableComponent<Component_ShrinkWrap.SolveResults>
    {
        /// <summary>
        /// Wraps the final mesh so Compute can return it from a Task and GetSolveResults can hand
        /// it back in SolveInstance.
        /// </summary>
        public class SolveResults
        {
            public Mesh M { get; set; }
        }
        public Component_ShrinkWrap()
          : base("ShrinkWrap", "Wrap",
              "ShrinkWrap a mesh or point cloud object",
              "Mesh", "Triangulation")
        {
        }
        protected override void RegisterInputParams(GH_InputParamManager pManager)
        {
            // SolveInstance reads these inputs by position, from 0 for Geometry to 7 for Settings,
            // so reordering them here means changing every index there.
            pManager.AddGeometryParameter("Geometry", "G", "Geometry to ShrinkWrap", GH_ParamAccess.list);
            pManager.AddNumberParameter("Edge Length", "E", "The desired target edge length in document units. Smaller values equal more mesh resolution at the expense of larger mesh sizes. If no edge length is provided, a value will be calculated based on heuristics to provide a loose shrinkwrapped mesh.", GH_ParamAccess.item);
            // Because input 1 is optional, GetData(1) can fail without stopping the solve, and
            // that failure is what triggers the bounding-box heuristic for the edge length.
            pManager[1].Optional = true;
            pManager.AddNumberParameter("Offset", "O", "Distance to offset outward or inward", GH_ParamAccess.item, 0.0d);
            pManager.AddIntegerParameter("Smoothing", "S", "The number of times to apply smoothing", GH_ParamAccess.item, 0);
            pManager.AddIntegerParameter("Optimization", "P", "Percentage [0-100%] of polygon optimization desired. Polygons will be reduced in areas of lower curvature. Lower values result in better feature preservation at the cost of more polygons.", GH_ParamAccess.item, 10);
            pManager.AddBooleanParameter("Fill Holes", "F", "Should mesh inputs have holes filled prior to being ShrinkWrapped. This value is ignored when input objects are Point Clouds", GH_ParamAccess.item, true);
            pManager.AddBooleanParameter("Preserve Colors", "Pc", "Preserve color of input geometry.", GH_ParamAccess.item, false);

            // Settings at index 7 is optional; when it is absent, meshing uses the document's
            // preview mesh parameters, or MeshingParameters.Default when there is no document.
            var param = new Param_ModelMeshingParameters();
            pManager.AddParameter(param, "Settings", "Ms", "Meshing settings to use when meshing input Geometry", GH_ParamAccess.item);
            pManager[pManager.ParamCount - 1].Optional = true;
        }
        protected override void RegisterOutputParams(GH_OutputParamManager pManager)
        {
            pManager.AddMeshParameter("Mesh", "M", "Resulting ShrinkWrap mesh", GH_ParamAccess.item);
        }

        /// <summary>
        /// Returns null only when objs is null, and SolveInstance then sets no output. Point clouds
        /// are wrapped one by one with the same parameters, and any that return null are dropped.
        /// Their meshes then join the converted input meshes for one combined ShrinkWrap call.
        /// </summary>
        private SolveResults Compute(IEnumerable<IGH_GeometricGoo> objs, MeshingParameters mp, ShrinkWrapParameters parameters)
        {
            if (objs == null) { return null; }
            var meshes = new List<Mesh>();
            var pointClouds = new List<PointCloud>();
            foreach (var obj in MeshableObjects(objs, mp))
            {
                var mesh = obj as Mesh;
                if (mesh != null) { meshes.Add(mesh); continue; }
                var pointCloud = obj as PointCloud;
                if (pointCloud != null) { pointClouds.Add(pointCloud); continue; }
            }
            foreach (var pointCloud in pointClouds)
            {
                if (pointCloud != null)
                {
                    var mesh = Mesh.ShrinkWrap(pointCloud, parameters, CancelToken);
                    if (mesh != null)
                        meshes.Add(mesh);
                }
            }
            // The combined call also wraps the meshes produced from point clouds, so each point
            // cloud is wrapped twice: once alone and once together with everything else.
            return new SolveResults { M = Mesh.ShrinkWrap(meshes, parameters, CancelToken) };
        }
        /// <summary>
        /// Collapses a fragment array into one mesh: zero fragments give null, which callers treat
        /// as skip; one fragment is returned as the same instance; three fragments are appended
        /// into a new Mesh.
        /// </summary>
        private static Mesh MergeFragments(params Mesh[] fragments)
        {
            switch (fragments.Length)
            {
                case 0: return null;
                case 1: return fragments[0];
                default:
                    var mesh = new Mesh();
                    mesh.Append(fragments);
                    return mesh;
            }
        }
        /// <summary>
        /// Same rule for Breps. The pipe built from a curve may come back as several pieces, and
        /// this joins them by appending into a new Brep before meshing.
        /// </summary>
        private static Brep MergeFragments(params Brep[] fragments)
        {
            switch (fragments.Length)
            {
                case 0: return null;
                case 1: return fragments[0];
                default:
                    var brep = new Brep();
                    foreach (var fragment in fragments) { brep.Append(fragment); }
                    return brep;
            }
        }
        /// <summary>
        /// A lazy iterator: nothing is converted until Compute enumerates it. Null or invalid items
        /// are filtered out first. Item types that match no branch are skipped without any message.
        /// Loose points are only collected during the loop and are yielded as one PointCloud after
        /// all other geometry.
        /// </summary>
        private static IEnumerable<GeometryBase> MeshableObjects(IEnumerable<IGH_GeometricGoo> objs, MeshingParameters mp)
        {
            var points = new List<Point3d>();
            foreach (var obj in objs.Where(x => x?.IsValid ?? false))
            {
                if (obj is GH_Point ghPoint) { points.Add(ghPoint.Value); continue; }
                if (obj is GH_PointCloud ghPointCloud) { yield return ghPointCloud.Value; continue; }
                if (obj is GH_Mesh ghMesh) { yield return ghMesh.Value; continue; }
                if (obj is GH_Box ghBox) { yield return ghBox.Mesh(); continue; }
                if (obj is GH_Curve ghCurve)
                {
                    // A curve has no surface to wrap, so it becomes a flat-capped pipe with a
                    // radius of twice the document tolerance. The pipe is meshed with mp, and both
                    // the pipe pieces and the mesh pieces are merged into single objects.
                    var mesh = MergeFragments(Mesh.CreateFromBrep(
                        MergeFragments(Brep.CreatePipe(ghCurve.Value, 2.0 * DocumentTolerance(), true,
                          PipeCapMode.Flat, false, DocumentTolerance(), DocumentAngleTolerance())), mp));
                    if (mesh == null)
                        continue;
                    yield return mesh;
                    continue;
                }
                if (obj is GH_Surface ghSurface)
                {
                    var mesh = MergeFragments(Mesh.CreateFromBrep(ghSurface.Value, mp));
                    if (mesh == null)
                        continue;
                    yield return mesh;
                    continue;
                }
                if (obj is GH_Extrusion ghExtrusion)
                {
                    var mesh = Mesh.CreateFromExtrusion(ghExtrusion.Value, mp);
                    if (mesh == null)
                        continue;
                    yield return mesh;
                    continue;
                }
                if (obj is GH_Brep ghBrep)
                {
                    var mesh = MergeFragments(Mesh.CreateFromBrep(ghBrep.Value, mp));
                    if (mesh == null)
                        continue;
                    yield return mesh;
                    continue;
                }
                if (obj is GH_SubD ghSubD)
                {
                    // SubD display parameters are derived from the same meshing parameters, and
                    // the mesh location is set to Surface before the density is computed for this
                    // particular SubD.
                    var smp = mp.SubDDisplayParameters();
                    smp.MeshLocation = SubDComponentLocation.Surface;
                    yield return Mesh.CreateFromSubD(ghSubD.Value, (SubDDisplayParameters.Density)smp.DisplayDensity(ghSubD.Value));
                    continue;
                }
                if (obj is GH_GeometryGroup geometryGroup)
                {
                    // Groups recurse with the same meshing parameters, so nested groups are
                    // flattened to any depth.
                    foreach (var geometry in MeshableObjects(geometryGroup.Objects, mp))
                        yield return geometry;
                    continue;
                }
                if (obj is GH_InstanceReference instanceReference)
                {
                    var xform = instanceReference.ModelTransform;
                    var definition = instanceReference.InstanceDefinition;
                    if (definition is not null)
                    {
                        foreach (var geometry in MeshableObjects(definition.Objects.Select(x => x.Geometry), mp))
                        {
                            // Each definition object is duplicated before the instance transform
                            // is applied, so the shared definition geometry is left unmoved.
                            var placed = geometry.Duplicate();
                            placed.Transform(xform);
                            yield return placed;
                        }
                    }
                    continue;
                }

            }
            // All single points from this call become one cloud. For example, five GH_Point inputs
            // yield a single PointCloud of five points, which Compute then wraps as one object.
            if (points.Count > 0)
                yield return new Rhino.Geometry.PointCloud(points);
        }

        protected override void SolveInstance(IGH_DataAccess DA)
        {
            // The document's preview mesh settings are the default; the optional Settings input
            // replaces them on either path.
            var mp = OnPingDocument()?.PreviewCurrentMeshParameters ?? MeshingParameters.Default;
            if (InPreSolve)
            {
                var objs = new List<IGH_GeometricGoo>();
                // These values are only fallbacks that GetData overwrites; input 1 instead falls
                // back to the bounding-box heuristic below.
                var edgeLength = 0.01d;
                var offset = 0.0d;
                var smoothingIterations = 0;
                var polygonOptimization = 10;
                var fillHoles = true;
                var preserveColors = false;
                Task<SolveResults> task = null;
                // Every input except edge length and settings must be read; if any read fails,
                // task stays null and that null is still added to TaskList.
                if (DA.GetDataList(0, objs) &&
                    DA.GetData(2, ref offset) &&
                    DA.GetData(3, ref smoothingIterations) &&
                    DA.GetData(4, ref polygonOptimization) &&
                    DA.GetData(5, ref fillHoles) &&
                    DA.GetData(6, ref preserveColors))
                {
                    if (!DA.GetData(1, ref edgeLength))
                    {
                        //Pick a heuristic TargetEdgeLength based on max dimension of all geometry bounding boxes
                        var bbox = BoundingBox.Empty;
                        foreach (var obj in objs)
                        {
                            if (obj == null) { continue; }
                            bbox.Union(obj.Boundingbox);
                        }
                        // The edge length is one fortieth of the combined box diagonal. For a box
                        // spanning 30 by 40 by 0 units, the diagonal is 50 and the edge length is
                        // 1.25.
                        edgeLength = bbox.Diagonal.Length / 40;
                    }
                    ModelMeshingParameters modelParams = null;
                    if (DA.GetData<ModelMeshingParameters>(7, ref modelParams))
                        mp = modelParams.ToMeshingParameters(null);
                    var parameters = new ShrinkWrapParameters { TargetEdgeLength = edgeLength, FillHolesInInputObjects = fillHoles, Offset = offset, SmoothingIterations = smoothingIterations, PolygonOptimization = polygonOptimization, PreserveColors = preserveColors };
                    // The lambda captures the local lists and parameters, and CancelToken is
                    // passed both to Task.Run and to every ShrinkWrap call inside Compute.
                    task = Task.Run(() => Compute(objs, mp, parameters), CancelToken);
                }
                TaskList.Add(task);
                return;
            }

            // A false result means no task result exists for this iteration, so the same inputs
            // are read again and Compute runs synchronously on this thread.
            if (!GetSolveResults(DA, out SolveResults results))
            {
                //Runs when solving without preview
                var objs = new List<IGH_GeometricGoo>();
                var edgeLength = 0.01;
                var offset = 0.0;
                var smoothingIterations = 0;
                var polygonOptimization = 10;
                var fillHoles = true;
                var preserveColors = false;
                // Unlike the pre-solve path, each missing required input returns at once, so the
                // component sets no output for this iteration.
                if (!DA.GetDataList(0, objs)) return;
                if (!DA.GetData(1, ref edgeLength))
                {
                    //Pick a heuristic TargetEdgeLength based on max dimension of all geometry bounding boxes
                    //If they haven't selected an input, this matches the interactive previews SolutionHint behavior seen when running in InPreSolve
                    var bbox = BoundingBox.Empty;
                    foreach (var obj in objs)
                    {
                        if (obj == null) { continue; }
                        bbox.Union(obj.Boundingbox);
                    }
                    edgeLength = bbox.Diagonal.Length / 40;
                }

                if (!DA.GetData(2, ref offset)) return;
                if (!DA.GetData(3, ref smoothingIterations)) return;
                if (!DA.GetData(4, ref polygonOptimization)) return;
                if (!DA.GetData(5, ref fillHoles)) return;
                if (!DA.GetData(6, ref preserveColors)) return;
                ModelMeshingParameters modelParams = null;
                if (DA.GetData<ModelMeshingParameters>(7, ref modelParams))
                    mp = modelParams.ToMeshingParameters(null);
                var parameters = new ShrinkWrapParameters { TargetEdgeLength = edgeLength, FillHolesInInputObjects = fillHoles, Offset = offset, SmoothingIterations = smoothingIterations, PolygonOptimization = polygonOptimization, PreserveColors = preserveColors };
                results = Compute(objs, mp, parameters);
            }

            // results is null when Compute got a null list; results.M itself may still be null if
            // the combined ShrinkWrap returns nothing.
            if (results != null)
                DA.SetData(0, results.M);
        }
        public override GH_Exposure Exposure => GH_Exposure.septenary | GH_Exposure.obscure;
        public override Guid ComponentGuid => new Guid(@"{af684a85-eb3c-4d62-8931-cc2820855100}");
        protected override System.Drawing.Bitmap Icon => Properties.Resources.GHShrinkWrap_24x24;
    }
}
