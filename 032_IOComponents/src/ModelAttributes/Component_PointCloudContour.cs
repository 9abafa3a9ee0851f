/*
 * Produces evenly spaced planar contour curves from a point cloud. SolveInstance reads the inputs
 * in array order. It returns with no output when the cloud, start point, direction or spacing is
 * missing or invalid, and reports an error for a zero direction or a spacing below tolerance. It
 * then builds a line along the direction: stretched through the cloud's bounding box when Limit is
 * off, or running from the start point for the direction vector's own length when Limit is on. The
 * contour call is wrapped in a local function and handed to TrySetDataList, which fills the single
 * curve-list output.
 */
using Grasshopper.Kernel;
using Grasshopper.Kernel.Types;
using Rhino.Geometry;
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Linq;

namespace IOComponents.ModelAttributes
{
    public class Component_PointCloudContour : ZuiComponent
    {
        /// <summary>
        /// SolveInstance reads these by position with a running index. Moving an entry changes
        /// which name each read uses, and the nullable type of each read must match the parameter
        /// at that position. The first five entries are Binding and the last five are Secondary.
        /// </summary>
        static readonly ParamDefinition[] inputs = 
        {
            new ParamDefinition(new Grasshopper.Kernel.Parameters.Param_PointCloud() { Name = "Cloud", NickName = "Pc", Description = "Point Cloud", Optional = true },ParamRelevance.Binding),
            new ParamDefinition(new Grasshopper.Kernel.Parameters.Param_Point() { Name = "Start", NickName = "S", Description = "Contour start point", Optional = true },ParamRelevance.Binding),
            new ParamDefinition(new Grasshopper.Kernel.Parameters.Param_Vector() { Name = "Direction", NickName = "N", Description = "Contour normal direction", Optional = true },ParamRelevance.Binding),
            new ParamDefinition(new Grasshopper.Kernel.Parameters.Param_Number() { Name = "Distance", NickName = "D", Description = "Distance between contours", Optional = true },ParamRelevance.Binding),
            new ParamDefinition(new Grasshopper.Kernel.Parameters.Param_Boolean() { Name = "Limit", NickName = "L", Description = "Limit contours to the range specified by the normal vector. If false, contours will be generated for the whole point cloud", Optional = true }.SetDefaultValue(false),ParamRelevance.Binding),
            new ParamDefinition(new Grasshopper.Kernel.Parameters.Param_Number() { Name = "Max Distance", NickName = "Mx", Description = "Maximum distance to plane. This can be thought of as a \"slab\" around the plane from which sample points are taken. Those sample points are projected to the section plane and a polyline is found that connects them. This distance depends on the size of the point cloud and the spacing of the points.", Optional = true },ParamRelevance.Secondary),
            new ParamDefinition(new Grasshopper.Kernel.Parameters.Param_Number() { Name = "Min Distance", NickName = "Mn", Description = "Minimum distance between points. This is the threshold value for the minimum spacing between adjacent sample points. If there are points closer than that, some are not used.", Optional = true },ParamRelevance.Secondary),
            new ParamDefinition(new Grasshopper.Kernel.Parameters.Param_Boolean() { Name = "Open", NickName = "O", Description = "Create open curves. If false, closed section curves will be returned.", Optional = true }.SetDefaultValue(true) ,ParamRelevance.Secondary),
            new ParamDefinition(new Grasshopper.Kernel.Parameters.Param_Boolean() { Name = "Smooth", NickName = "S", Description = "Create a smooth curve. If false, a polyline (degree = 1) will be returned.", Optional = true }.SetDefaultValue(false) ,ParamRelevance.Secondary),
            new ParamDefinition(new Grasshopper.Kernel.Parameters.Param_Number() { Name = "Fit Tolerance", NickName = "F", Description = "The tolerance used to fit the curve through the polyline.", Optional = true },ParamRelevance.Secondary),
        };

        /// <summary>
        /// A single list output, filled from the delegate passed at the end of SolveInstance.
        /// </summary>
        static readonly ParamDefinition[] outputs =
        {
            new ParamDefinition(new Grasshopper.Kernel.Parameters.Param_Curve() { Name = "Curves", NickName = "C", Description = "The section curves", Access = GH_ParamAccess.list }, ParamRelevance.Binding),
        };

        public override GH_Exposure Exposure => GH_Exposure.secondary;
        public override Guid ComponentGuid => new Guid("{a45e648e-a4f5-4408-a222-9b67f64a8622}");
        protected override Bitmap Icon => UIUtility.LoadSVG("PointCloudContour");
        public Component_PointCloudContour() : base("Point Cloud Contour", "PC Contour", "Create a series of planar curves by intersecting planes with a cloud of points", "Intersect", "Mathematical") { }


        protected override ParamDefinition[] Inputs => inputs;

        protected override ParamDefinition[] Outputs => outputs;

        protected override void SolveInstance(IGH_DataAccess DA)
        {
            int inputIndex = 0;

            // Only the cloud read can end the solve here. The other reads ignore the returned
            // flag, and their nullables are checked below instead.
            if (!TryGetData(DA, inputs[inputIndex++].Param.Name, out GH_PointCloud? pointCloud)) { return; }
            TryGetData(DA, inputs[inputIndex++].Param.Name, out Point3d? start);
            TryGetData(DA, inputs[inputIndex++].Param.Name, out Vector3d? direction);
            TryGetData(DA, inputs[inputIndex++].Param.Name, out double? distance);
            TryGetData(DA, inputs[inputIndex++].Param.Name, out bool? limit);
            TryGetData(DA, inputs[inputIndex++].Param.Name, out double? maxDist);
            TryGetData(DA, inputs[inputIndex++].Param.Name, out double? minDist);
            TryGetData(DA, inputs[inputIndex++].Param.Name, out bool? openCurves);
            TryGetData(DA, inputs[inputIndex++].Param.Name, out bool? smooth);
            TryGetData(DA, inputs[inputIndex++].Param.Name, out double? fitTolerance);

            #region Validate inputs

            // An invalid cloud, or one with two points or fewer, ends the solve with no message
            // and no curves.
            if (pointCloud?.Value is null || !pointCloud.Value.IsValid || pointCloud?.Value.Count <= 2)
            {
                return;
            }

            if (!start.HasValue || !start.Value.IsValid)
            {
                return;
            }

            if (!direction.HasValue || !direction.Value.IsValid)
            {
                return;
            }

            if (!distance.HasValue)
            {
                return;
            }

            if (!limit.HasValue)
            {
                limit = false;
            }

            // This runs after the HasValue tests, so Value is known to be present. IsTiny rejects
            // a zero-length vector, which gives no axis to contour along.
            if (direction.Value.IsTiny())
            {
                AddRuntimeMessage(GH_RuntimeMessageLevel.Error, "Normal direction vector cannot be zero-length");
                return;
            }

            // The magnitude is compared, so a spacing of -0.0001 is rejected just like 0.0001
            // whenever the tolerance is larger.
            if (Math.Abs(distance.Value) < DocumentTolerance())
            {
                AddRuntimeMessage(GH_RuntimeMessageLevel.Error, "Contour distance must be larger than the document absolute tolerance");
                return;
            }

            // A negative spacing becomes a positive one running the other way. For example, D = -2
            // with N = (0,0,1) becomes D = 2 with N = (0,0,-1).
            if (distance.Value < 0)
            {
                distance = Math.Abs(distance.Value);
                direction = -direction.Value;
            }

            #endregion

            // These fallbacks apply when the secondary inputs gave no value: max distance 0.1, min
            // spacing 0.05, open curves, polyline output and fit tolerance 0.01.
            maxDist = maxDist ?? 0.1;
            minDist = minDist ?? 0.05;
            openCurves = openCurves ?? true;
            smooth = smooth ?? false;
            fitTolerance = fitTolerance ?? 0.01;

            Line line = default;
            // In unlimited mode the line is lengthened to span the whole cloud. If the cloud
            // yields no bounding box, or the line cannot be extended through it, nothing is
            // output.
            if (!limit.Value)
            {
                if (!(pointCloud?.Value?.GetBoundingBox(false) is BoundingBox boundingBox))
                {
                    return;
                }

                direction.Value.Unitize();
                // Line(from, direction, length) runs from the start point along the direction for
                // the given length. ExtendThroughBox then lengthens it to reach across the cloud's
                // box.
                line = new Line(start.Value, direction.Value, direction.Value.Length);

                if (!line.ExtendThroughBox(boundingBox))
                {
                    return;
                }
            }
            else
            {
                // In limited mode, contours are taken only between the start point and the start
                // point plus the direction vector. With N = (0,0,10) and D = 2, the range is 10
                // units long, or five intervals.
                line = new Line(start.Value, direction.Value, direction.Value.Length);
            }

            int outputIndex = 0;

            // This local function captures the prepared line and settings. TrySetDataList receives
            // the function itself rather than its result, so the contouring runs only when that
            // helper invokes it.
            IEnumerable<Curve>? CreateContours()
            {
                // The cloud is matched again by pattern so that a non-null PointCloud can be
                // passed to RhinoCommon.
                if (!(pointCloud is GH_PointCloud goo) || !(goo.Value is PointCloud rawPointCloud))
                {
                    return null;
                }

                // Contour planes are spaced by distance along line.From to line.To, using the
                // active Rhino document's absolute tolerance. Passing smooth and its negation
                // requests either spline or polyline curves, never both. ToList materialises the
                // sequence.
                return rawPointCloud
                    .CreateContourCurves(line.From, line.To, distance.Value, Grasshopper.Instances.ActiveRhinoDoc.ModelAbsoluteTolerance, maxDist.Value, minDist.Value,
                    openCurves.Value, smooth.Value, !smooth.Value, fitTolerance.Value)
                .ToList();
            }
            TrySetDataList(DA, outputs[outputIndex++].Param.Name, CreateContours);
        }
    }

}
