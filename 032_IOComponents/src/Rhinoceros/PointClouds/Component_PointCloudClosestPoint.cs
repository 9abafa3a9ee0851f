/*
 * Finds the point of a point cloud nearest to a given point and outputs that point's location, its
 * index in the cloud and its distance from the given point. SolveInstance reads both inputs,
 * returns without output on a missing or invalid point or cloud, and asks RhinoCommon's
 * PointCloud.ClosestPoint for the index that all three outputs are derived from.
 */
using System;
using System.Drawing;
using System.Linq;
using Grasshopper.Kernel;
using Grasshopper.Kernel.Parameters;
using Grasshopper.Kernel.Types;
using Grasshopper.Rhinoceros;
using Rhino.Geometry;

namespace IOComponents.Rhinoceros.PointClouds
{
    /// <summary>
    /// Component to find the closest point in a point cloud
    /// </summary>
    public class Component_PointCloudClosestPoint : ZuiComponent
    {
        #region Parameters
        /// <summary>The parameter definitions of the inputs</summary>
        private static readonly ParamDefinition[] inputs = new ParamDefinition[]
        {
            new ParamDefinition(new Param_Point()
            {
                Name = "Point",
                NickName = "P",
                Description = "The point to search from"
            }),
            new ParamDefinition(new Param_PointCloud()
            {
                Name = "Cloud",
                NickName = "Pc",
                Description = "Point Cloud to search"
            })
        };
        
        /// <summary>The parameter definitions of the outputs</summary>
        private static readonly ParamDefinition[] outputs = new ParamDefinition[]
        {
            new ParamDefinition(new Param_Point()
            {
                Name = "Closest Point",
                NickName = "P",
                Description = "The point in the cloud that is closest to the input point"
            }),
            new ParamDefinition(new Param_Integer()
            {
                Name = "Index",
                NickName = "I",
                Description = "The index of the closest point in the cloud"
            }, ParamRelevance.Primary),
            new ParamDefinition(new Param_Number()
            {
                Name = "Distance",
                NickName = "D",
                Description = "The distance between the closest point in the cloud and the input point"
            }, ParamRelevance.Primary)
        };
        #endregion

        #region Base overrides
        /// <inheritdoc/>
        public override GH_Exposure Exposure => GH_Exposure.quarternary;

        /// <inheritdoc/>
        public override Guid ComponentGuid => new Guid("{6E7F413C-7D1A-45BB-B337-90C3376F6A0B}");

        /// <inheritdoc/>
        protected override Bitmap Icon => BitmapExtension.LoadSVG("PointCloudClosestPoint");

        /// <summary>
        /// Initializes a new instance of the Component_PointCloudClosestPoint class.
        /// </summary>
        public Component_PointCloudClosestPoint()
            : base("Point Cloud Closest Point", "Point Cloud CP",
                "Find the closest point in a point cloud",
                "Vector", "Point")
        {
        }

        /// <inheritdoc/>
        protected override ParamDefinition[] Inputs => inputs;

        /// <inheritdoc/>
        protected override ParamDefinition[] Outputs => outputs;

        /// <inheritdoc/>
        protected override void SolveInstance(IGH_DataAccess DA)
        {
            #region Inputs
            // inputIndex walks the inputs array, so the reads must keep the array's declaration
            // order.
            int inputIndex = 0;
            TryGetData(DA, inputs[inputIndex++].Param.Name, out Point3d? point);
            TryGetData(DA, inputs[inputIndex++].Param.Name, out GH_PointCloud pointCloud);
            // Both values are read before either is checked; a null or invalid point, or a null or
            // invalid cloud, ends the solution with no outputs set.
            if (point == null || !point.Value.IsValid) return;
            if (pointCloud == null || !pointCloud.IsValid) return;
            int index = pointCloud.Value.ClosestPoint(point.Value);
            // A negative index means no closest point was found, for example in an empty cloud, so
            // indexing the cloud below would be invalid.
            if (index < 0) return;
            #endregion

            #region Outputs
            int outputIndex = 0;
            // The location, index and distance all come from the same index, so the three outputs
            // always describe the same cloud point.
            TrySetData(DA, outputs[outputIndex++].Param.Name, () => pointCloud.Value[index].Location);
            TrySetData(DA, outputs[outputIndex++].Param.Name, () => index);
            // Distance is measured from the cloud point's location to the input point.
            TrySetData(DA, outputs[outputIndex++].Param.Name, () => pointCloud.Value[index].Location.DistanceTo(point.Value));
            #endregion
        }
        #endregion
    }
}
