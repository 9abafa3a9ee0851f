/*
 * Meshes a planar region through a native routine, using polylines of three kinds. The closed
 * polyline with the largest area becomes the outer boundary, the other closed ones become holes,
 * and open ones become hard edges. All vertices are pooled into one point cloud, and each polyline
 * is turned into cloud indices and then into segment index pairs in three lists. These go to the
 * native call together with the points flattened to 2D, and the returned pointer is wrapped as a
 * Mesh and added if it is valid.
 */
using Rhino;
using Rhino.Commands;
using Rhino.DocObjects;
using Rhino.Geometry;
using Rhino.Input;
using Rhino.Runtime;
using Rhino.Runtime.InteropWrappers;

using System;
using System.Collections.Generic;
using System.Linq;

using ON_DateTime = System.UInt64;


namespace Commands.Commands.Developer
{
  [CommandStyle(Style.ScriptRunner)]
  public class TestQuasaren2dMeshPolylineEx2 : Command
  {
    public override string EnglishName { get { return "TestQuasarenMeshPolylineEx2"; } }

    protected override Result RunCommand(RhinoDoc doc, RunMode mode)
    {
      RhinoApp.WriteLine("Select a number of non-intersecting polylines.");


      var rc = RhinoGet.GetMultipleObjects("Select a few polylines.\nClosed ones are interpreted as boundary and holes, open ones as hard edges.\nBehavior is untested in case of intersections.", false, ObjectType.Curve, out var objectReferences);
      if (rc != Result.Success)
        return rc;

      var plcs = objectReferences
        .Select(r => r.Curve() as PolylineCurve)
        .Where(cc => cc != null)
        .Select(cc => cc.ToPolyline()).ToList();

      // Stays -1 when no closed polyline qualifies, and then the boundary list "used" remains
      // empty.
      int DeclaredBoundary = -1;

      if (plcs.Where(c => c.IsClosed).Any())
      {
        double area = 0;
        for(int i = 0; i<plcs.Count; i++)
        {
          if(plcs[i].IsClosed)
          {
            // If the area cannot be computed, the value is -1, which never passes the test below
            // against a start of 0. Because the test is >=, a later curve with an equal area wins
            // a tie.
            var plca = AreaMassProperties.Compute(plcs[i].ToPolylineCurve())?.Area ?? -1.0;
            if(plca >= area)
            {
              area = plca;
              DeclaredBoundary = i;
            }
          }
        }
      }

      // Every vertex, including the repeated closing point of closed polylines, is added, so the
      // cloud can hold coincident points.
      var polyPts = plcs.SelectMany(a => a.Select(aa => new Point3d(aa))).ToList();
      var pc = new PointCloud(polyPts);

      // ClosestPoint returns a cloud index for each vertex, so coincident vertices resolve to the
      // same index and polylines that share a vertex become connected.
      var polylinesOfIndices = plcs.Select(pl => pl.Select(p => pc.ClosestPoint(p)).ToArray()).ToArray();

      var hardEdges = new List<IndexPair>();
      var holes = new List<IndexPair>();
      var used = new List<IndexPair>();

      for (int i = 0; i < plcs.Count; i++)
      {
        var plci = polylinesOfIndices[i];
        // n points give n-1 segments; because a closed polyline repeats its start point, its last
        // segment is the closing edge.
        int plcilen = plci.Length - 1;
        if (plcs[i].IsClosed)
        {
          if (i == DeclaredBoundary)
          {
            for (int j = 0; j < plcilen; j++)
              used.Add(new IndexPair(plci[j], plci[j + 1]));
          }
          else
          {
            for (int j = 0; j < plcilen; j++)
              holes.Add(new IndexPair(plci[j], plci[j + 1]));
          }
        }
        else
        {
          for (int j = 0; j < plcilen; j++)
            hardEdges.Add(new IndexPair(plci[j], plci[j + 1]));
        }
      }


      // The points stay in polyPts order, which is the cloud's order, so the index pairs refer to
      // this array.
      var pointsOfWholeScene = polyPts.Select(p => new Point2d(p)).ToArray();

      IntPtr ptr_mesh = UnsafeNativeMethods.RHC_GH2_Mesh2dPointsAndEdges_V01_R8SR11(
              pointsOfWholeScene, pc.Count,
              used.ToArray(), used.Count,
              holes.ToArray(), holes.Count,
              hardEdges.ToArray(), hardEdges.Count,
              true, true, doc.ModelAbsoluteTolerance);

      // A zero pointer means the native side produced no mesh.
      if (ptr_mesh == IntPtr.Zero)
        return Result.Failure;

      var msh = GeometryBase.CreateGeometryHelper(ptr_mesh, null) as Mesh;
      if (msh == null || !msh.IsValid)
        return Result.Failure;

      doc.Objects.Add(msh);
      doc.Views.Redraw();

      return Result.Success;
    }
  }
}
