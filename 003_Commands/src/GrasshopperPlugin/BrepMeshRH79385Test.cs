/*
 * Hidden command that meshes one Boolean-union Brep concurrently in a user-chosen number of tasks
 * and reports how many meshes match across tasks. The prompt loop reads and saves the task count
 * and two toggles. The shape is built once, and one BrepMesher shared by all tasks runs DoIt in
 * each task. Each task's mesh array is then compared mesh by mesh against task 0's by CRC, and the
 * Brep is added to the document.
 */
using System;
using System.Threading.Tasks;

using Rhino;
using Rhino.FileIO;
using Rhino.Commands;
using Rhino.Input;
using Rhino.Input.Custom;
using Rhino.Geometry;
using Rhino.Display;

namespace GrasshopperPlugin
{
  [System.Runtime.InteropServices.Guid("FD9815AC-3319-47E8-8650-4EFAF38BD17A")]
  [CommandStyle(Style.Hidden)]
  public sealed class BrepMeshRH79385Test : Rhino.Commands.Command
  {
    public override string EnglishName
    {
      get { return "TestParallelMeshing"; }
    }

    protected override Result RunCommand(RhinoDoc doc, RunMode mode)
    {
      // Last-used values come from the command's saved settings, so pressing Enter at the prompt
      // reruns with the previous choices.
      int parallel = Settings.GetInteger("Parallel", 16);
      bool duplicate = Settings.GetBool("Duplicate", false);
      bool setfaces = Settings.GetBool("SetFaces", false);

      // The loop re-prompts only after an option toggle; any other accepted result breaks out, and
      // cancel or any unlisted result leaves the command.
      while (true)
      {
        var go = new GetInteger();
        go.SetLowerLimit(1, false);
        go.SetUpperLimit(1024, false);
        go.SetDefaultInteger(parallel);
        go.SetCommandPrompt("Number of simultaneous tasks");
        go.AddOption("Duplicate", duplicate ? "Yes" : "No");
        go.AddOption("SetFaces", setfaces ? "Yes" : "No");
        switch(go.Get())
        {
          // Pressing Enter keeps the stored task count unchanged.
          case GetResult.NoResult:
          case GetResult.Nothing:
            break;

          case GetResult.Option:
            if (go.Option().EnglishName.Equals("Duplicate"))
            {
              duplicate = !duplicate;
              Settings.SetBool("Duplicate", duplicate);
              continue;
            }
            if (go.Option().EnglishName.Equals("SetFaces"))
            {
              setfaces = !setfaces;
              Settings.SetBool("SetFaces", setfaces);
              continue;
            }
            break;
          
          case GetResult.Number:
            parallel = go.Number();
            Settings.SetInteger("Parallel", parallel);
            break;
          
          default:
            return Result.Cancel;
        }
        break;
      }
      
      var box = new Box(Plane.WorldXY, new Interval(-1, 1), new Interval(-1, 1), new Interval(-1, 1));
      var a = new Torus(new Plane(new Point3d(1.75, 0, 0), Vector3d.ZAxis), 2, 0.5);
      var b = new Torus(new Plane(new Point3d(-1.75, 0, 0), Vector3d.YAxis), 2, 0.5);
      // The box and the two tori are unioned at tolerance 0.001, and only the first resulting Brep
      // is meshed.
      var brep = Brep.CreateBooleanUnion(new[] { box.ToBrep(), a.ToBrep(), b.ToBrep() }, 0.001)[0];
      var bm = new BrepMesher(brep, duplicate, setfaces);
      var tasks = new Task<Mesh[]>[parallel];
      try
      {
        for (int i = 0; i < parallel; i++)
          tasks[i] = Task.Run(new Func<Mesh[]>(bm.DoIt));
        // Wait rethrows a task fault as an AggregateException, so the handler below walks the
        // InnerException chain and prints each nested type and message.
        Task.WhenAll(tasks).Wait();
      }
      catch (Exception ex)
      {
        for (Exception e = ex; e != null; e = e.InnerException)
        {
          RhinoApp.WriteLine();
          RhinoApp.WriteLine(string.Format("Exception: {0}", e.GetType()));
          RhinoApp.WriteLine(e.Message);
        }
        return Result.Failure;
      }

      int identical = 0, different = 0;
      // Every task is compared only with task 0, so the loop starts at 1. For example, with 4
      // tasks that each return 10 matching meshes, identical ends at 30. A task whose array length
      // differs adds just 1 to different, without its meshes being compared. With one task, both
      // counts stay 0.
      for (int i = 1; i < tasks.Length; i++)
      {
        var a0 = tasks[0].Result;
        var a1 = tasks[i].Result;
        if (a0.Length != a1.Length)
        {
          different++;
          continue;
        }
        for (int j = 0; j < a0.Length; j++)
        {
          if (a0[j].DataCRC(0) == a1[j].DataCRC(0))
          {
            identical++;
            continue;
          }
          different++;
        }
      }
      RhinoApp.WriteLine(string.Format("Identical meshes among {0} tasks: {1}", parallel, identical));
      RhinoApp.WriteLine(string.Format("Different meshes among {0} tasks: {1}", parallel, different));
      doc.Objects.AddBrep(brep);
      return Result.Success;
    }
  }

  /// <summary>
  /// Holds one Brep and two flags; DoIt can run on many threads at once against the same instance.
  /// </summary>
  public sealed class BrepMesher
  {
    readonly Brep _brep;
    readonly bool _setfaces;
    readonly bool _duplicate;

    public BrepMesher(Brep brep, bool duplicate, bool setfaces)
    {
      _brep = brep;
      _setfaces = setfaces;
      _duplicate = duplicate;
    }

    public Mesh[] DoIt()
    {
      var brep = _brep;
      // With Duplicate, each call meshes its own copy; otherwise all calls read the shared Brep.
      if (_duplicate)
        brep = brep.DuplicateBrep();
      var meshes = Mesh.CreateFromBrep(brep, MeshingParameters.QualityRenderMesh);
      if (_setfaces)
      {
        // Mesh i is stored as the render mesh of face i; without Duplicate, every task writes onto
        // the faces of the same shared Brep.
        for (int i = 0; i < meshes.Length; i++)
          brep.Faces[i].SetMesh(MeshType.Render, meshes[i]);
      }
      return meshes;
    }
  }
}
