/*
 * A Grasshopper component that slices a point cloud with a stack of parallel planes and outputs
 * the section curves as one list. SolveInstance reads the inputs in the order of the static inputs
 * array and fills in a default for every optional value. It then builds a Line along the contour
 * normal, and the line's two ends bound where slicing happens. The line's endpoints, the spacing
 * and the slab settings go to RhinoCommon's PointCloud.CreateContourCurves, and its result goes to
 * the single Curves output. Invalid or degenerate input ends the solve early, in some cases with a
 * runtime message and in others silently.
 */
using System;
using System.Linq;
using Grasshopper.Kernel;
using Grasshopper.Kernel.Parameters;
using Grasshopper.Kernel.Types;
using Rhino.Geometry;

namespace IOComponents.Rhinoceros.PointClouds
{
  public class Component_PointCloudContour : ZuiComponent
  {
    /// <summary>
    /// This array is shared by every instance. SolveInstance reads it by position with a running
    /// index, so the order here must match the order of the TryGetData calls. Only Cloud is
    /// required, and the other inputs fall back to defaults set in code.
    /// </summary>
    static readonly ParamDefinition[] inputs =
    {
      new ParamDefinition(new Param_PointCloud { Name = "Cloud", NickName = "Pc", Description = "Point Cloud" }),
      new ParamDefinition(new Param_Point { Name = "Start", NickName = "S", Description = "Contour start point", Optional = true }),
      new ParamDefinition(new Param_Vector { Name = "Direction", NickName = "N", Description = "Contour normal direction", Optional = true }),
      new ParamDefinition(new Param_Number { Name = "Distance", NickName = "D", Description = "Distance between contours", Optional = true }),
      new ParamDefinition(new Param_Boolean { Name = "Limit", NickName = "L", Description = "Limit contours to the range specified by the normal vector. If false, contours will be generated for the whole point cloud", Optional = true }.SetDefaultValue(false)),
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
    public override Guid ComponentGuid => new Guid("{a45e648e-a4f5-4408-a222-9b67f64a8622}");
    protected override System.Drawing.Bitmap Icon => BitmapExtension.LoadSVG("PointCloudContour");
    public Component_PointCloudContour() : base("Point Cloud Contour", "PC Contour", "Create a series of planar curves by intersecting planes with a cloud of points", "Intersect", "Mathematical")
    { }

    protected override void SolveInstance(IGH_DataAccess DA)
    {
      int i = 0;
      // Only a missing cloud stops the solve at this point. The optional reads below leave their
      // nullable outputs null when nothing is supplied.
      if (!TryGetData(DA, inputs[i++].Param.Name, out GH_PointCloud pointCloud))
        return;
      TryGetData(DA, inputs[i++].Param.Name, out Point3d? startPoint);
      TryGetData(DA, inputs[i++].Param.Name, out Vector3d? normalDir);
      TryGetData(DA, inputs[i++].Param.Name, out double? distance);
      TryGetData(DA, inputs[i++].Param.Name, out bool? limit);
      TryGetData(DA, inputs[i++].Param.Name, out double? maxDist);
      TryGetData(DA, inputs[i++].Param.Name, out double? minDist);
      TryGetData(DA, inputs[i++].Param.Name, out bool? openCurves);
      TryGetData(DA, inputs[i++].Param.Name, out bool? smooth);
      TryGetData(DA, inputs[i++].Param.Name, out double? fitTolerance);

      if (!pointCloud.IsValid)
      {
        AddRuntimeMessage(GH_RuntimeMessageLevel.Warning, "Input point cloud geometry is not valid.");
        return;
      }
      var cloud = pointCloud.Value;
      // A cloud with fewer than three points returns with no message and no output set.
      if (cloud.Count < 3)
        return;
      var bbox = cloud.GetBoundingBox(false);

      // The ??= writes the bounding-box center back into startPoint, which is what makes
      // startPoint.Value safe to read when the line is built below.
      var start = startPoint ??= bbox.Center;
      if (!start.IsValid)
        return;
      var normalVec = normalDir ?? Vector3d.ZAxis;
      if (!normalVec.IsValid)
        return;
      // Storing the defaulted vector back into normalDir guarantees it is non-null for the later
      // .Value reads.
      normalDir = normalVec;
      if (normalVec.IsTiny())
      {
        AddRuntimeMessage(GH_RuntimeMessageLevel.Error, "Normal direction vector cannot be zero-length");
        return;
      }
      // A negative spacing reverses the stepping direction instead. With N = (0,0,5) and D = -2,
      // normalDir becomes (0,0,-5) and D becomes 2, while normalVec keeps its original sign.
      if (distance.HasValue && distance < 0)
      {
        normalDir = -normalDir;
        distance = -distance;
      }

      maxDist = maxDist ?? 0.1;
      minDist = minDist ?? 0.05;
      openCurves = openCurves ?? true;
      smooth = smooth ?? false;
      fitTolerance = fitTolerance ?? 0.01;

      Line line;
      // With Limit, the line starts at the start point and runs along normalDir for the length of
      // the input vector. For example, N = (0,0,5) slices only over five units.
      if(limit is true)
      {
        line = new Line(startPoint.Value, normalDir.Value, normalVec.Length);
      }
      else
      {
        normalVec.Unitize();
        // Otherwise the line runs from the start point by normalDir and is then stretched across
        // the cloud's bounding box. If it cannot be extended through the box, the solve ends
        // without output.
        line = new Line(startPoint.Value, normalDir.Value);
        if (!line.ExtendThroughBox(bbox))
          return;
      }

      var tolerance = DocumentTolerance();
      // Without a spacing, the line is split into ten intervals, so a 50-unit line gives a spacing
      // of 5.
      distance ??= line.Length / 10.0;

      // This check comes after the default, so a derived spacing is also held to the document
      // tolerance.
      if (distance < tolerance)
      {
        AddRuntimeMessage(GH_RuntimeMessageLevel.Error, "Contour distance must be larger than the document absolute tolerance");
        return;
      }

      i = 0;
      // The slab width passed on is at least twice Min Distance, so Mx 0.05 with Mn 0.05 becomes
      // 0.1. Smooth and its negation go in as the spline and polyline flags, so only one kind of
      // curve is requested. ToList runs only on a non-null result.
      TrySetDataList(DA, outputs[i++].Param.Name, () => cloud.CreateContourCurves(line.From, line.To, distance.Value, tolerance, Math.Max(maxDist.Value, minDist.Value * 2), minDist.Value, openCurves.Value, smooth.Value, !smooth.Value, fitTolerance.Value)?.ToList());
    }
  }
}
