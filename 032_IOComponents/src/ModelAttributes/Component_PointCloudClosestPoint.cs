/*
 * Finds the point of a point cloud nearest to a given point, then outputs that point, its index in
 * the cloud and the distance between the two. Inputs and outputs are accessed by a running index
 * over the static arrays, so the order of the arrays must match the order of the reads and writes.
 * Nothing is output when the point or the cloud is missing or invalid, or when the search yields a
 * negative index.
 */
using System;
using System.Linq;
using System.Drawing;
using Grasshopper.Kernel;
using Rhino.Geometry;
using Grasshopper.Kernel.Data;
using Grasshopper.Kernel.Types;
using Grasshopper;
using Grasshopper.Kernel.Parameters;

namespace IOComponents.ModelAttributes
{
    public class Component_PointCloudClosestPoint : ZuiComponent
    {
        private static readonly ParamDefinition[] inputs = new ParamDefinition[]
        {
            new( new Param_Point()
            {
                Name = "Point",
                NickName = "P",
                Description = "The point to search from",
                Optional = true
            }, ParamRelevance.Binding ),
            new( new Param_PointCloud()
            {
                Name = "Cloud",
                NickName = "Pc",
                Description = "Point Cloud to search",
                Optional = true
            }, ParamRelevance.Binding )
        };

        private static readonly ParamDefinition[] outputs = new ParamDefinition[]
        {
            new( new Param_Point()
            {
                Name = "Closest Point",
                NickName = "P",
                Description = "The point in the cloud that is closest to the input point"
            }, ParamRelevance.Binding ),
            new( new Param_Integer()
            {
                Name = "Index",
                NickName = "I",
                Description = "The index of the closest point in the cloud"
            }  ),
            new( new Param_Number ()
            {
                Name = "Distance",
                NickName = "D",
                Description = "The distance between the closest point in the cloud and the input point"
            }  ),
        };


        public override GH_Exposure Exposure => GH_Exposure.quarternary;

        public override Guid ComponentGuid => new Guid("{6e7f413c-7d1a-45bb-b337-90c3376f6a0b}");
        protected override Bitmap Icon => UIUtility.LoadSVG("PointCloudClosestPoint");

        public Component_PointCloudClosestPoint()
          : base("Point Cloud Closest Point", "Point Cloud CP", "Find the closest point in a point cloud", "Vector", "Point")
        {
        }

        protected override ParamDefinition[] Inputs => inputs;
        protected override ParamDefinition[] Outputs => outputs;

        protected override void SolveInstance(IGH_DataAccess DA)
        {
            int i = 0;
            // The point arrives as a nullable value, which is why HasValue is tested before
            // IsValid below.
            TryGetData<Point3d>(DA, inputs[i++].Param.Name, out var point );

            TryGetData<GH_PointCloud>(DA, inputs[i++].Param.Name, out var pointCloud);
            if (!point.HasValue || !point.Value.IsValid)
                return;
            if (pointCloud is null || !pointCloud.IsValid)
                return;

            // For example, with a cloud of (0,0,0) and (5,0,0), searching from (4,0,0) gives index
            // 1 and then a distance of 1.
            var index = pointCloud?.Value?.ClosestPoint(point.Value);
            if (index < 0)
                return;

            i = 0;
            // The location and the distance are both looked up again from the cloud through the
            // index, so all three outputs describe the same cloud point.
            TrySetData( DA, outputs [ i++ ].Param.Name, () => pointCloud?.Value?[index.Value].Location );
            TrySetData( DA, outputs [ i++ ].Param.Name, () => index.Value );
            TrySetData( DA, outputs [ i++ ].Param.Name, () => pointCloud?.Value?[index.Value].Location.DistanceTo(point.Value) );
        }
    }
}
