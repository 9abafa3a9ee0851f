/*
 * Draws the outer border of every n-gon in a picked mesh as a separate polyline object in the
 * document.
 */
using System;
using Rhino;
using Rhino.Commands;
using Rhino.Input;
using Rhino.Input.Custom;
using Rhino.Geometry;

namespace Commands.Commands
{
  [CommandStyle(Style.ScriptRunner)]
  public class TestNgonBorder : Command
  {
    public TestNgonBorder()
    {
      TheCommand = this;
    }

    ///<summary>The only instance of the TestNgonBorder command.</summary>
    public static TestNgonBorder TheCommand { get; private set; }

    ///<returns>The command name as it appears on the Rhino command line.</returns>
    public override string EnglishName => "TestNgonBorder";

    protected override Result RunCommand(RhinoDoc doc, RunMode mode)
    {
      var go = new GetObject();
      go.GeometryFilter = Rhino.DocObjects.ObjectType.Mesh;
      if (GetResult.Object != go.Get())
        return Result.Cancel;

      var mesh = go.Object(0).Mesh();
      // Returns Failure if the picked reference yields no mesh. A mesh with no n-gons adds nothing
      // and still returns Success.
      if (null == mesh)
        return Result.Failure;

      
      foreach(var ngon in mesh.Ngons)
      {
        // The boundary list holds unsigned mesh-vertex indices, so each is cast to int to index
        // Vertices.
        var indices = ngon.BoundaryVertexIndexList();
        var polyline = new Polyline();
        foreach(var index in indices)
        {
          // Only the listed vertices are added. No extra point repeating the first one is
          // appended.
          polyline.Add(mesh.Vertices[(int)index]);
        }
        doc.Objects.AddPolyline(polyline);
      }

      return Result.Success;
    }
  }
}
