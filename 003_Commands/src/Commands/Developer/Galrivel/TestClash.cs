/*
 * Hidden command that asks for two meshes and a distance, passes each mesh to MeshClash.Search as
 * a one-item list, and prints how many clash events came back.
 */
using System;
using System.Collections.Generic;
using Rhino;
using Rhino.Commands;
using Rhino.Input;
using Rhino.Input.Custom;
using Rhino.UI;
using Rhino.Geometry;
using Rhino.DocObjects;
using Rhino.Geometry.Intersect;

namespace Commands.Commands.Developer.Galrivel
{
  [CommandStyle(Style.Hidden)]  
  public class TestClash : Command
  {
    public override string EnglishName => nameof(TestClash);

    protected override Result RunCommand(RhinoDoc doc, RunMode mode)
    {
      // Failure is returned only when a pick is not completed; every later exit is Success or
      // Cancel.
      var rc = Result.Failure;

      var go = new GetObject();
      go.SetCommandPrompt("Pick a mesh");
      if (go.Get() != GetResult.Object)
        return rc;
      
      var mesh_A = go.Object(0).Object() as MeshObject;

      go = new GetObject();
      go.SetCommandPrompt("Pick another mesh");
      // With preselection off, the second mesh must be picked interactively, so the object
      // preselected for the first pick is not taken again.
      go.EnablePreSelect(false, true);
      if (go.Get() != GetResult.Object)
        return rc;
      
      var mesh_B = go.Object(0).Object() as MeshObject;

      // If either pick is not a mesh object, the search is skipped and the command still returns
      // Success.
      if (null!=mesh_A && null!=mesh_B)
      {
        List<MeshObject> list_A = new List<MeshObject>();
        List<MeshObject> list_B = new List<MeshObject>();
        list_A.Add(mesh_A);
        list_B.Add(mesh_B);

        GetNumber gn = new GetNumber();
        gn.SetCommandPrompt("Distance");
        if (GetResult.Number != gn.Get())
          return Result.Cancel;
        double distance = gn.Number();
        var results = MeshClash.Search(list_A, list_B, distance);

        RhinoApp.WriteLine("Found {0} clash events\n", results.Length);
      }

      return Result.Success;
    }
  }
}
