using System;
using System.Collections.Generic;
using System.Linq;

using Rhino;
using Rhino.Commands;
using Rhino.DocObjects;
using Rhino.Geometry;
using Rhino.Geometry.Intersect;
using Rhino.Input;

namespace Commands.Commands.Developer;

[CommandStyle(Style.ScriptRunner)]
public class TestQuasarenEnclosingCircle : Command
{
  public override string EnglishName => "TestQuasarenEnclosingCircle";

  protected override Result RunCommand(RhinoDoc doc, RunMode mode)
  {
    ObjRef[] objrefs;
    var rc = RhinoGet.GetMultipleObjects("Select points", false, ObjectType.Point, out objrefs);
    if (rc != Result.Success)
    {
      return rc;
    }
    var points = new List<Point2d>();
    foreach (var objref in objrefs)
    {
      var p = objref.Point();
      // Z is dropped, so the circle is computed in the XY plane and drawn at Z = 0.
      points.Add(new Point2d(p.Location.X, p.Location.Y));
    }
    if (!Circle.TrySmallestEnclosingCircle(points, RhinoDoc.ActiveDoc.ModelAbsoluteTolerance, out Circle circle, out int[] boundaryPointsIndicies))
    {
      return Result.Failure;
    }
    doc.Objects.Add(circle.ToNurbsCurve());
    // An empty text dot marks each point that lies on the circle and defines it.
    foreach (var i in boundaryPointsIndicies)
    {
      var t = points[i];
      var tdot = new TextDot("", new Point3d(t.X, t.Y, 0));
      doc.Objects.Add(tdot);
    }
    doc.Views.Redraw();
    return Result.Success;
  }
}

[CommandStyle(Style.ScriptRunner)]
public class TestQuasaren2dMeshPolyline : Command
{
  public override string EnglishName => "TestQuasarenMeshPolyline";

  protected override Result RunCommand(RhinoDoc doc, RunMode mode)
  {
    RhinoApp.WriteLine("Select a closed polyline.");
    var rc = RhinoGet.GetPolyline(out Polyline polyline);

    if (rc != Result.Success)
    {
      return rc;
    }

    if (!polyline.IsClosed)
    {
      RhinoApp.WriteLine("The input curve not closed.");
      return Result.Failure;
    }

    // The mesher needs a simple boundary, so any self-intersection rejects the input.
    if (Intersection.CurveSelf(polyline.ToPolylineCurve(), doc.ModelAbsoluteTolerance).Any())
    {
      RhinoApp.WriteLine("The input curve is self-intersecting.");
      return Result.Failure;
    }

    // points is a deferred query that is re-evaluated each time it is enumerated. The cloud, the
    // indices and the vertices all see the same sequence in the same order.
    var points = polyline.Select(aa => new Point3d(aa));
    var pc = new PointCloud(points);

    // To each point in the input model, associate the index of that point in the input point cloud.
    int[] input_point_cloud_indices = points.Select(p => pc.ClosestPoint(p)).ToArray();

    // Make it of type int[][] explicitly - this isn't strictly needed in C#, but it's a good example.
    var vertex_indices = new int[][] { input_point_cloud_indices };

    // Prepare data structure that'll hold the edges. These are IndexPairs, so all we have to set now is the points - the topology provides the edges.
    List<Rhino.IndexPair> edges = new List<Rhino.IndexPair>();

    // Prepare 'vertex_indices' accessible as 'a'.
    var a = input_point_cloud_indices;
    // A closed polyline repeats its first point at the end, so n is the number of distinct
    // vertices. For example, a square has 5 points, n = 4, and the edges are 0-1, 1-2, 2-3, 3-0,
    // with % n wrapping the last edge back to the start.
    int n = a.Length - 1;

    // The edges are always emitted counterclockwise. A clockwise input is walked backward with
    // each pair reversed.
    if (polyline.ToPolylineCurve().ClosedCurveOrientation() == CurveOrientation.CounterClockwise)
    {
      for (int i = 0; i < n; i++)
      {
        edges.Add(new Rhino.IndexPair(a[i], a[(i + 1) % n]));
      }
    }
    else
    {
      for (int i = n - 1; i >= 0; i--)
      {
        // For example, with n = 4 this gives 0-3, 3-2, 2-1, 1-0, which is the counterclockwise
        // order of a clockwise square.
        edges.Add(new Rhino.IndexPair(a[(i + 1) % n], a[i]));
      }
    }

    var vertices = points.Select(p => new Point2d(p)).ToArray();
    var edges_array = edges.ToArray();


    // The vertex array matches the cloud's order, so the edge indices address the same points. The
    // tolerance is the model's absolute tolerance.
    var output_mesh_ptr = UnsafeNativeMethods.RHC_Mesh2dPointsAndEdges_R8SR11(vertices, vertices.Length,
      edges_array, edges_array.Length, true, true, doc.ModelAbsoluteTolerance);

    if (output_mesh_ptr == IntPtr.Zero)
    {
      return Result.Failure;
    }

    var output_mesh = GeometryBase.CreateGeometryHelper(output_mesh_ptr, null) as Mesh;

    // A missing mesh or an invalid mesh counts as failure, and nothing is added.
    if (output_mesh is not { IsValid: true })
    {
      // Mesh construction failed.
      return Result.Failure;
    }

    doc.Objects.Add(output_mesh);
    doc.Views.Redraw();
    return Result.Success;
  }
}

[CommandStyle(Style.ScriptRunner)]
public class TestQuasaren2dMeshPolylineEx : Command
{
  public override string EnglishName => "TestQuasarenMeshPolylineEx";

  protected override Result RunCommand(RhinoDoc doc, RunMode mode)
  {
    RhinoApp.WriteLine("Select a number of non-intersecting closed polylines.");
    var rc = RhinoGet.GetMultipleObjects($"Select a few polylines.\nThere must be only one which is closed, and it must be the outermost one.\nBehavior is untested on input that fails to comply - this is just a test command.\n",
      false, ObjectType.Curve, out var objrefs);

    if (rc != Result.Success)
    {
      return rc;
    }

    // Collect the polylines.

    var polylines = objrefs.Select(r => r.Curve() as PolylineCurve).Where(cc => cc != null).Select(cc => cc.ToPolyline()).ToList();

    // Only the first closed polyline found is treated as the boundary. If none is closed, the
    // index stays -1 and every polyline gets label-3 edges.
    int closed_crv_index = -1;
    var ccwcw = CurveOrientation.Undefined;
    for (int i = 0; i < polylines.Count; i++)
    {
      if (polylines[i].IsClosed)
      {
        closed_crv_index = i;
        ccwcw = polylines[i].ToPolylineCurve().ClosedCurveOrientation();
        break;
      }
    }
    // Build a list of all input points from all the input polylines.
    var points = polylines.SelectMany(a => a.Select(aa => new Point3d(aa)));

    // Build a pointcloud from these. The resulting mesh will use points from this cloud, with the same indices.
    var pc = new PointCloud(points);

    // To each point in the input polylines, associate the index of that point in the input point cloud.
    int[][] input_point_cloud_indices =
      polylines.Select(pl => pl.Select(p => pc.ClosestPoint(p)).ToArray()).ToArray();

    // Prepare data structure that'll hold the edges. These are IndexPairs, so all we have to set now is the points - the topology provides the edges.
    List<Rhino.IndexPair> edge_list = new List<Rhino.IndexPair>();

    // One label per edge: 1 for edges of the closed polyline, 3 for all others.
    List<int> labels_list = new List<int>();

    for (int i = 0; i < polylines.Count; i++)
    {
      var vt_index = input_point_cloud_indices[i];
      // For a closed polyline, n counts distinct vertices and % n wraps the last edge to the
      // first. For an open one, n is the edge count, and no wrap is applied.
      int n = vt_index.Length - 1;

      if (i == closed_crv_index)
      {

        // The boundary is always emitted counterclockwise, and a clockwise outline is reversed,
        // matching the single-polyline command.
        if (ccwcw == CurveOrientation.CounterClockwise)
        {
          for (int jj = 0; jj < n; jj++)
          {
            edge_list.Add(new Rhino.IndexPair(vt_index[jj], vt_index[(jj + 1) % n]));
            labels_list.Add(1);
          }
        }
        else
        {
          for (int jj = n - 1; jj >= 0; jj--)
          {
            edge_list.Add(new Rhino.IndexPair(vt_index[(jj + 1) % n], vt_index[jj]));
            labels_list.Add(1);
          }
        }
      }
      else
      {
        // Open polylines become chains. For example, 4 points give edges 0-1, 1-2, 2-3.
        for (int jj = 0; jj < n; jj++)
        {
          edge_list.Add(new Rhino.IndexPair(vt_index[jj], vt_index[jj + 1]));
          labels_list.Add(3);
        }
      }
    }


    var output_mesh_ptr = IntPtr.Zero;

    {
      // We transform the lists we created earlier to arrays.

      var vertices = points.Select(p => new Point2d(p)).ToArray();
      var edges_array = edge_list.ToArray();
      var labels_array = labels_list.ToArray();

      // The count passed is the cloud's point count, which equals the vertex array length since
      // both come from the same points. labels_array holds one label per edge, in the same order
      // as edges_array.
      output_mesh_ptr = UnsafeNativeMethods.RHC_GH2_Mesh2dPointsAndEdges_V00_R8SR11(vertices, pc.Count, edges_array,
        edge_list.Count, labels_array, true, true, doc.ModelAbsoluteTolerance);
    }

    if (output_mesh_ptr == IntPtr.Zero)
    {
      return Result.Failure;
    }

    var output_mesh = GeometryBase.CreateGeometryHelper(output_mesh_ptr, null) as Mesh;

    if (output_mesh is not { IsValid: true })
    {
      // Mesh construction failed.
      return Result.Failure;
    }

    doc.Objects.Add(output_mesh);
    doc.Views.Redraw();
    return Result.Success;
  }
}
