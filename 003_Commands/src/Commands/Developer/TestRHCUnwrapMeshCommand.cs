/*
 * Flattens the picked object's render meshes: each is split into pieces at its unwelded edges, all
 * pieces are unwrapped together, and each piece that passes validation is added to the document as
 * a new mesh using the source object's attributes.
 */
using System;
using System.Collections.Generic;
using Rhino;
using Rhino.Commands;
using Rhino.DocObjects;
using Rhino.Geometry;
using Rhino.Input;
using Rhino.Input.Custom;
using Rhino.Render;

namespace Commands.Commands.Developer
{
  [Rhino.Commands.CommandStyle(Rhino.Commands.Style.ScriptRunner)]
  public class TestRHCUnwrapMeshCommand : Rhino.Commands.Command
  {
    static TestRHCUnwrapMeshCommand _instance;
    public TestRHCUnwrapMeshCommand() { _instance = this; }
    public static TestRHCUnwrapMeshCommand Instance => _instance;
    public override string EnglishName => "TestRHCUnwrapMesh";
    protected override Result RunCommand(RhinoDoc doc, RunMode mode)
    {
      ObjRef objref = null;
      using (GetObject go = new GetObject())
      {
        go.SetCommandPrompt("Select object");
        go.GeometryFilter = ObjectType.Brep | ObjectType.Extrusion | ObjectType.Mesh;
        if (go.Get() != GetResult.Object)
          return go.CommandResult();

        objref = go.Object(0);
      }
      var rhino_object = doc.Objects.FindId(objref.ObjectId);
      if (rhino_object != null)
      {
        var meshes = rhino_object.GetMeshes(MeshType.Render);
        var unwrap_meshes = new List<Mesh>();
        foreach (var mesh in meshes)
          foreach (var un_mesh in mesh.ExplodeAtUnweldedEdges())
            unwrap_meshes.Add(un_mesh);

        var uw = new MeshUnwrapper(unwrap_meshes);
        // When unwrapping fails, no meshes are added and the command still reports success.
        if (uw.Unwrap(MeshUnwrapMethod.ConformalEnergyMinimization))
        {
          foreach (var m in unwrap_meshes)
          {
            // Old surface data is cleared first, so the surface parameters come only from the
            // texture coordinates the unwrap just wrote.
            m.ClearSurfaceData();
            m.SetSurfaceParametersFromTextureCoordinates();
            // A piece that fails validation is skipped, and the rest are still added.
            if (m.IsValidWithLog(out _))
              doc.Objects.AddMesh(m, rhino_object.Attributes);
          }
        }
      }
      return Result.Success;
    }
  }
}
