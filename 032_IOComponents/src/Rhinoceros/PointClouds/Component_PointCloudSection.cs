/*
 * A Grasshopper component that cuts a point cloud with a single plane and outputs the section
 * curves as a list. SolveInstance reads the cloud and the plane, then the optional slab and curve
 * settings in the order of the static inputs array. It substitutes fixed defaults for any missing
 * settings and passes everything to RhinoCommon's PointCloud.CreateSectionCurve. Unusable input
 * ends the solve without any runtime message.
 */
using System;
using System.Linq;
using Grasshopper.Kernel;
using Grasshopper.Kernel.Parameters;
using Grasshopper.Kernel.Types;
using Rhino.Geometry;

namespace IOComponents.Rhinoceros.PointClouds
{
  public class Component_PointCloudSection : ZuiComponent
  {
    /// <summary>
    /// SolveInstance reads this array by position through a running index, so reordering its
    /// entries means reordering the TryGetData calls as well.
    /// </summary>
    static readonly ParamDefinition[] inputs =
    {
      new ParamDefinition(new Param_PointCloud { Name = "Cloud", NickName = "Pc", Description = "Point Cloud" }),
      new ParamDefinition(new Param_Plane { Name = "Plane", NickName = "Pl", Description = "The intersecting plane" }),
      new ParamDefinition(new Param_Number { Name = "Max Distance", NickName = "Mx", Description = "Maximum distance to plane. This can be thought of as a \"slab\" around the plane from which sample points are taken. Those sample points are projected to the section plane and a polyline is found that connects them. This distance depends on the size of the point cloud and the spacing of the points.", Optional = true }, ParamRelevance.Secondary),
      new ParamDefinition(new Param_Number { Name = "Min Distance", NickName = "Mn", Description = "Minimum distance between points. This is the threshold value for the minimum spacing between adjacent sample points. If there are points closer than that, some are not used.", Optional = true }, ParamRelevance.Secondary),
      new ParamDefinition(new Param_Boolean { Name = "Open", NickName = "O", Description = "Create open curves. If false, closed section curves will be returned.", Optional = true }.SetDefaultValue(true), ParamRelevance.Secondary),
      new ParamDefinition(new Param_Boolean { Name = "Smooth", NickName = "S", Description = "Create a smooth curve. If false, a polyline (degree = 1) will be returned.", Optional = true }.SetDefaultValue(false), ParamRelevance.Secondary),
      new ParamDefinition(new Param_Number { Name = "Fit Tolerance", NickName = "F", Description = "The tolerance used to fit the curve through the polyline.", Optional = true }, ParamRelevance.Secondary),
    };
    protected override ParamDefinition[] Inputs => inputs;

    static readonly ParamDefinition[] outputs =
    {
      new ParamDefinition(new Param_Curve { Name = "Curves", NickName = "C", Description = "The section curves", Access = GH_ParamAccess.list }),
    };
    protected override ParamDefinition[] Outputs => outputs;

    public override GH_Exposure Exposure => GH_Exposure.secondary;
    public override Guid ComponentGuid => new Guid("{e28fa9c3-aed2-4595-bbd3-497255f7280c}");
    protected override System.Drawing.Bitmap Icon => BitmapExtension.LoadSVG("PointCloudSection");
    public Component_PointCloudSection() : base("Point Cloud Section", "PC Section", "Create a planar section by intersecting a plane with a cloud of points", "Intersect", "Mathematical")
    { }

    protected override void SolveInstance(IGH_DataAccess DA)
    {
      int i = 0;
      if (!TryGetData(DA, inputs[i++].Param.Name, out GH_PointCloud pointCloud))
        return;
      TryGetData(DA, inputs[i++].Param.Name, out Plane? plane);
      TryGetData(DA, inputs[i++].Param.Name, out double? maxDist);
      TryGetData(DA, inputs[i++].Param.Name, out double? minDist);
      TryGetData(DA, inputs[i++].Param.Name, out bool? openCurves);
      TryGetData(DA, inputs[i++].Param.Name, out bool? smooth);
      TryGetData(DA, inputs[i++].Param.Name, out double? fitTolerance);

      // This rejects a null wrapper, a null or invalid cloud, or a cloud with two or fewer points,
      // all silently.
      if (pointCloud?.Value is not { IsValid: true, Count: > 2 })
        return;
      // The plane read is not checked for success. A missing plane leaves the nullable null, and
      // this pattern rejects that too.
      if (plane is not { IsValid: true })
        return;

      // These are the same defaults as in the contour component: slab 0.1, spacing 0.05, open
      // curves, polyline output and fit tolerance 0.01. Unlike there, Max Distance is not raised
      // to twice Min Distance.
      maxDist = maxDist ?? 0.1;
      minDist = minDist ?? 0.05;
      openCurves = openCurves ?? true;
      smooth = smooth ?? false;
      fitTolerance = fitTolerance ?? 0.01;

      i = 0;
      // The document's absolute tolerance goes in as the intersection tolerance, and Smooth plus
      // its negation choose between spline and polyline output. The null-conditional operators
      // mean a null cloud value yields null instead of throwing.
      TrySetDataList(DA, outputs[i++].Param.Name, () => pointCloud?.Value?.CreateSectionCurve(plane.Value, DocumentTolerance(), maxDist.Value, minDist.Value, openCurves.Value, smooth.Value, !smooth.Value, fitTolerance.Value));
    }
  }
}
