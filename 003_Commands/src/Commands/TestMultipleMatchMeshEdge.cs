/*
 * Collects the meshes behind the mesh edges the user picks and runs Mesh.MatchEdges across them
 * with a distance of 0.1. Each resulting mesh is added to the document as a new blue object, and
 * the picked meshes stay as they were.
 */
using Rhino;
using Rhino.Commands;
using Rhino.DocObjects;
using Rhino.Geometry;
using Rhino.Input;
using Rhino.Input.Custom;
using System.Collections.Generic;
using System.Drawing;

namespace Commands.Commands
{
  [CommandStyle(Style.ScriptRunner)]
  public class TestMultipleMatchMeshEdge : Command
  {
    public TestMultipleMatchMeshEdge()
    {
      TheCommand = this;
    }

    public static TestMultipleMatchMeshEdge TheCommand { get; private set; }

    public override string EnglishName => "TestMultipleMatchMeshEdge";

    protected override Result RunCommand(RhinoDoc doc, RunMode mode)
    {
      var go = new GetObject();
      go.GeometryAttributeFilter = Rhino.Input.Custom.GeometryAttributeFilter.MeshEdge;
      // Accepts one or more mesh-edge picks with no upper limit. Each edge pick's Mesh() gives the
      // mesh that owns it.
      if (GetResult.Object != go.GetMultiple(1,0))
        return Result.Cancel;

      var meshes = new List<Mesh>();
      foreach (var obj_ref in go.Objects())
      {
        
        if (null == obj_ref) continue;
        var mesh = obj_ref.Mesh();
        // References that yield no mesh are skipped, so MatchEdges sees only real meshes.
        if (null == mesh) continue;
        meshes.Add(mesh);
      }

      var duplicate = Mesh.MatchEdges(meshes, 0.1, true,true ,true , false);
 

      // ColorFromObject makes ObjectColor take effect instead of the layer colour, so every added
      // result shows in blue.
      var duplicateAtts = new ObjectAttributes();
      duplicateAtts.ColorSource = ObjectColorSource.ColorFromObject;
      duplicateAtts.ObjectColor = Color.Blue;

      foreach (var mesh in duplicate)
      {
        doc.Objects.AddMesh(mesh, duplicateAtts);
      }
      
      

      return Result.Success;
    }
  }
}
