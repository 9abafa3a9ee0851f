/*
 * A Grasshopper component that outputs a random subsample of a point cloud, holding a requested
 * number of points. Both inputs are required. The solve stops silently unless the cloud is valid
 * and non-empty and the count is positive.
 */
using System;

using Grasshopper.Kernel;
using Grasshopper.Kernel.Parameters;
using Grasshopper.Kernel.Types;
using Rhino.Geometry;

namespace IOComponents.Rhinoceros.PointClouds
{
  public class Component_ReducePointCloud : ZuiComponent
  {
    public override GH_Exposure Exposure => GH_Exposure.quarternary;
    public override Guid ComponentGuid => new Guid("{c64901d0-c4ad-4d2a-b389-6f7c6fbe318d}");
    protected override System.Drawing.Bitmap Icon => BitmapExtension.LoadSVG("PointCloudReducePoints");
    public Component_ReducePointCloud() : base("Reduce Point Cloud", "Reduce", "Reduce the number of points in a point cloud", "Vector", "Point")
    { }

    static readonly ParamDefinition[] inputs =
    {
      new ParamDefinition(new Param_PointCloud { Name = "Cloud", NickName = "Pc", Description = "Point Cloud to reduce" }),
      new ParamDefinition(new Param_Integer { Name = "Samples", NickName = "S", Description = "The number of points the new point cloud should contain" }),
    };
    protected override ParamDefinition[] Inputs => inputs;

    static readonly ParamDefinition[] outputs =
    {
      new ParamDefinition(new Param_PointCloud { Name = "Cloud", NickName = "Pc", Description = "A subsample of the original point cloud" }),
    };
    protected override ParamDefinition[] Outputs => outputs;

    protected override void SolveInstance(IGH_DataAccess DA)
    {
      int i = 0;
      if (!TryGetData(DA, inputs[i++].Param.Name, out GH_PointCloud pointCloud))
        return;
      if (!TryGetData(DA, inputs[i++].Param.Name, out GH_Integer pointCount))
        return;

      if (pointCloud is null || !pointCloud.Value.IsValid || pointCloud.Value.Count <= 0)
        return;
      if (pointCount is null || pointCount.Value <= 0)
        return;

      i = 0;
      // The positive check above keeps the uint cast from turning a negative count into a huge
      // one. The token from DA.SolutionToken() is passed along with the count.
      TrySetData(DA, outputs[i++].Param.Name, () => pointCloud.Value.GetRandomSubsample((uint) pointCount.Value, DA.SolutionToken()));
    }
  }
}
