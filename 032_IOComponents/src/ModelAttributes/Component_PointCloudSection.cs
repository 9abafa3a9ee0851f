/*
 * Cuts one planar section through a point cloud. SolveInstance reads the inputs in array order. It
 * returns with no output when the cloud is invalid or has fewer than three points, or when the
 * plane is missing or invalid. It then fills defaults for the optional settings. The section call
 * is passed as a lambda to TrySetDataList, which fills the single curve-list output.
 */
using Grasshopper.Kernel;
using Grasshopper.Kernel.Types;
using Rhino.Geometry;
using System;
using System.Drawing;

namespace IOComponents.ModelAttributes
{
    public class Component_PointCloudSection : ZuiComponent
    {
        /// <summary>
        /// SolveInstance reads these by position with a running index, so their order and types
        /// must match the reads there: cloud, then plane, then five Secondary settings.
        /// </summary>
        static readonly ParamDefinition[] inputs = 
        {
            new ParamDefinition(new Grasshopper.Kernel.Parameters.Param_PointCloud() { Name = "Cloud", NickName = "Pc", Description = "Point Cloud", Optional = true },ParamRelevance.Binding),
            new ParamDefinition(new Grasshopper.Kernel.Parameters.Param_Plane() { Name = "Plane", NickName = "Pl", Description = "The intersecting plane", Optional = true },ParamRelevance.Binding),
            new ParamDefinition(new Grasshopper.Kernel.Parameters.Param_Number() { Name = "Max Distance", NickName = "Mx", Description = "Maximum distance to plane. This can be thought of as a \"slab\" around the plane from which sample points are taken. Those sample points are projected to the section plane and a polyline is found that connects them. This distance depends on the size of the point cloud and the spacing of the points.", Optional = true },ParamRelevance.Secondary),
            new ParamDefinition(new Grasshopper.Kernel.Parameters.Param_Number() { Name = "Min Distance", NickName = "Mn", Description = "Minimum distance between points. This is the threshold value for the minimum spacing between adjacent sample points. If there are points closer than that, some are not used.", Optional = true },ParamRelevance.Secondary),
            new ParamDefinition(new Grasshopper.Kernel.Parameters.Param_Boolean() { Name = "Open", NickName = "O", Description = "Create open curves. If false, closed section curves will be returned.", Optional = true }.SetDefaultValue(true) ,ParamRelevance.Secondary),
            new ParamDefinition(new Grasshopper.Kernel.Parameters.Param_Boolean() { Name = "Smooth", NickName = "S", Description = "Create a smooth curve. If false, a polyline (degree = 1) will be returned.", Optional = true }.SetDefaultValue(false) ,ParamRelevance.Secondary),
            new ParamDefinition(new Grasshopper.Kernel.Parameters.Param_Number() { Name = "Fit Tolerance", NickName = "F", Description = "The tolerance used to fit the curve through the polyline.", Optional = true },ParamRelevance.Secondary),
        };

        /// <summary>
        /// One list output, which receives the curves produced by the section lambda.
        /// </summary>
        static readonly ParamDefinition[] outputs =
        {
            new ParamDefinition(new Grasshopper.Kernel.Parameters.Param_Curve() { Name = "Curves", NickName = "C", Description = "The section curves", Access = GH_ParamAccess.list }, ParamRelevance.Binding),
        };

        public override GH_Exposure Exposure => GH_Exposure.secondary;
        public override Guid ComponentGuid => new Guid("{e28fa9c3-aed2-4595-bbd3-497255f7280c}");
        protected override Bitmap Icon => UIUtility.LoadSVG("PointCloudSection");
        public Component_PointCloudSection()
          : base("Point Cloud Section", "PC Section",
              "Create a planar section by intersecting a plane with a cloud of points",
              "Intersect", "Mathematical")
        { }

        protected override ParamDefinition[] Inputs => inputs;
        protected override ParamDefinition[] Outputs => outputs;

        protected override void SolveInstance(IGH_DataAccess DA)
        {

            int inputIndex = 0;
            // Only this read can stop the solve directly. The plane and settings are checked
            // through their nullables after all the reads.
            if (!TryGetData(DA, inputs[inputIndex++].Param.Name, out GH_PointCloud pointCloud)) { return; }
            TryGetData(DA, inputs[inputIndex++].Param.Name, out Plane? plane);
            TryGetData(DA, inputs[inputIndex++].Param.Name, out double? maxDist);
            TryGetData(DA, inputs[inputIndex++].Param.Name, out double? minDist);
            TryGetData(DA, inputs[inputIndex++].Param.Name, out bool? openCurves);
            TryGetData(DA, inputs[inputIndex++].Param.Name, out bool? smooth);
            TryGetData(DA, inputs[inputIndex++].Param.Name, out double? fitTolerance);

            #region Validate inputs

            // An invalid cloud, or one with two points or fewer, gives no runtime message and no
            // curves.
            if (pointCloud?.Value is null || !pointCloud.Value.IsValid || pointCloud?.Value.Count <= 2)
            {
                return;
            }

            // A missing or invalid plane also ends the solve with no runtime message.
            if (!plane.HasValue || !plane.Value.IsValid)
            {
                return;
            }
            #endregion

            // The fallbacks match the contour component: max distance 0.1, min spacing 0.05, open
            // curves, polyline output and fit tolerance 0.01.
            maxDist = maxDist ?? 0.1;
            minDist = minDist ?? 0.05;
            openCurves = openCurves ?? true;
            smooth = smooth ?? false;
            fitTolerance = fitTolerance ?? 0.01;

            int outputIndex = 0;

            // The lambda is handed over unevaluated. When it runs, it uses the active Rhino
            // document's absolute tolerance and passes smooth with its negation, so exactly one of
            // spline or polyline output is requested. If the cloud's Value is null, the lambda
            // yields null.
            TrySetDataList(DA, outputs[outputIndex++].Param.Name,
                () => pointCloud?.Value?.CreateSectionCurve(
                    plane.Value, Grasshopper.Instances.ActiveRhinoDoc.ModelAbsoluteTolerance, maxDist.Value, minDist.Value, openCurves.Value, smooth.Value, !smooth.Value, fitTolerance.Value));
        }
    }

}
