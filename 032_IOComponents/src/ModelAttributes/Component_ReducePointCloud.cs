/*
 * Produces a random subsample of a point cloud that holds a requested number of points. The cloud
 * and the sample count are read in input-array order. The solve ends with no output when the cloud
 * read fails, when the cloud is null, invalid or empty, or when the count is missing, zero or
 * negative.
 */
using System;
using System.Drawing;
using System.Linq;
using Grasshopper;
using Grasshopper.Kernel;
using Grasshopper.Kernel.Data;
using Grasshopper.Kernel.Parameters;
using Grasshopper.Kernel.Types;
using Rhino.Geometry;
using Rhino.Runtime;
using Rhino.UI;

namespace IOComponents.ModelAttributes
{
    public class Component_ReducePointCloud : ZuiComponent
    {
        private static readonly ParamDefinition[] inputs = new ParamDefinition[]
        {
            new( new Param_PointCloud()
            {
                Name = "Cloud",
                NickName = "Pc",
                Description = "Point Cloud to reduce",
                Optional = true
            }, ParamRelevance.Binding),
            new( new Param_Integer()
            {
                Name = "Samples",
                NickName = "S",
                Description = "The number of points the new point cloud should contain",
                Optional = true
            }, ParamRelevance.Binding),
        };
        private static readonly ParamDefinition[] outputs = new ParamDefinition[]
        {
            new( new Param_PointCloud()
            {
                Name = "Cloud",
                NickName = "Pc",
                Description = "A subsample of the original point cloud"
            }, ParamRelevance.Binding),
        };

        public override GH_Exposure Exposure => GH_Exposure.quarternary;

        public override Guid ComponentGuid => new Guid("{c64901d0-c4ad-4d2a-b389-6f7c6fbe318d}");
        protected override Bitmap Icon => UIUtility.LoadSVG("PointCloudReducePoints");

        public Component_ReducePointCloud()
          : base("Reduce Point Cloud", "Reduce", "Reduce the number of points in a point cloud", "Vector", "Point")
        {

        }

        protected override ParamDefinition[] Inputs => inputs;
        protected override ParamDefinition[] Outputs => outputs;

        protected override void SolveInstance(IGH_DataAccess DA)
        {
            int i = 0;
            // Inputs here is the overriding property, which returns the same static inputs array.
            if ( !TryGetData( DA, Inputs [ i++ ].Param.Name, out GH_PointCloud pointCloud ) )
                return;

            // The count is read as a nullable int, so an absent value shows up as null rather than
            // zero.
            TryGetData(DA, Inputs[i++].Param.Name, out Int32? pointCount );

            // Guards the subsample call against a cloud with nothing to sample.
            if (pointCloud is null || !pointCloud.Value.IsValid || pointCloud.Value.Count <= 0)
                return;

            // Rejecting zero and negative counts keeps the unsigned conversion below from failing
            // on a negative value.
            if (pointCount is null || pointCount.Value <= 0)
                return;

            i = 0;
            // For example, Samples = 500 asks GetRandomSubsample for 500 points, and the resulting
            // cloud is wrapped in a new GH_PointCloud as the only output.
            TrySetData( DA, outputs [ i++ ].Param.Name, () => new GH_PointCloud(pointCloud?.Value!
                .GetRandomSubsample( Convert.ToUInt32(pointCount!.Value))) );
        }
    }
}
