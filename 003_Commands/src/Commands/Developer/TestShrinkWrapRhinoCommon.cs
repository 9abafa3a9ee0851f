/*
 * Shrink-wraps the selected meshes with fixed parameters: one selected mesh is wrapped both
 * directly and as a point cloud of its vertices, several are wrapped together into one mesh, and
 * each result is added to the document.
 */
using System.Collections.Generic;
using System.Linq;
using Rhino;
using Rhino.Commands;
using Rhino.Geometry;
using Rhino.Input;
using Rhino.UI;

namespace Commands.Commands.Developer
{
  [CommandStyle(Style.TestCommand)]
  public class TestShrinkWrapRhinoCommon : Command
  {
    public override string EnglishName => "TestShrinkWrapRhinoCommon";

    protected override Result RunCommand(Rhino.RhinoDoc doc, Rhino.Commands.RunMode mode)
    {
      var rc = RhinoGet.GetMultipleObjects("Select Mesh", false, Rhino.DocObjects.ObjectType.Mesh, out var objrefs);
      // Any unsuccessful selection is reported as Cancel.
      if (rc != Result.Success) return Result.Cancel;

      Mesh value = null;
      var parameter = new ShrinkWrapParameters
      {
        TargetEdgeLength = 1.0,
        FillHolesInInputObjects = true,
        Offset = 0.0,
        SmoothingIterations = 1,
        PolygonOptimization = 10
      };
      if (objrefs.Length == 1)
      {
        var mesh = objrefs.FirstOrDefault()?.Object().Geometry as Mesh;
        value = mesh?.ShrinkWrap(parameter);
        // The point-cloud result is added at once, so it stays in the document even when the mesh
        // wrap returns null and the command ends with Cancel.
        if (mesh != null)
        {
          var pointCloud = new PointCloud();
          pointCloud.AddRange(mesh.Vertices.ToPoint3dArray());
          var x = pointCloud.ShrinkWrap(parameter);
          if (x != null)
            doc.Objects.Add(x);
        }
      }
      else if (objrefs.Length > 1)
      {
        var meshes = new List<Mesh>();
        foreach (var objref in objrefs)
        {
          // Selected objects whose geometry is not a Mesh are left out of the combined wrap.
          var mesh = objref.Object().Geometry as Mesh;
          if (mesh != null)
            meshes.Add(mesh);
        }
        value = Mesh.ShrinkWrap(meshes, parameter);
      }
      if (value == null) return Result.Cancel;
      doc.Objects.Add(value);
      doc.Views.Redraw();
      return Result.Success;
    }
  }
}
