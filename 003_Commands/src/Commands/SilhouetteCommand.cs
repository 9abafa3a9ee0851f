/*
 * Computes silhouette curves of the selected surfaces, polysurfaces, meshes and block instances as
 * seen from the active viewport, and adds them as selected curves. Each selected object runs
 * CreateSilhouettes on its own background task. GetCancel waits for all the tasks and raises
 * TaskCompleted as each one finishes, and OnTaskCompleted adds that task's curves to the document.
 * The InternalEdges toggle adds crease edges and is kept in the command's settings between runs.
 */
using Rhino;
using Rhino.Commands;
using Rhino.DocObjects;
using Rhino.Geometry;
using Rhino.Input;
using Rhino.Input.Custom;
using Rhino.UI;
using System.Collections.Generic;
using System.Threading;
using System.Threading.Tasks;

namespace Commands.Commands
{
  public class SilhouetteCommand : Command
  {
    public override string EnglishName => LOC.COMMANDNAME("Silhouette");

    protected override Result RunCommand(RhinoDoc doc, RunMode mode)
    {
      var go = new GetObject();
      go.SetCommandPrompt(Localization.LocalizeString("Select surfaces, extrusions, or meshes to silhouette", 9));
      go.GeometryFilter = ObjectType.Surface | ObjectType.PolysrfFilter | ObjectType.Mesh | ObjectType.InstanceReference;
      go.GroupSelect = true;

      // Reads the saved InternalEdges choice, defaulting to true the first time.
      var include_creases = Settings.GetBool("InternalEdges", true);
      var optionToggle = new OptionToggle(include_creases, Localization.LocalizeCommandOptionValue("No", 13), Localization.LocalizeCommandOptionValue("Yes", 14));
      go.AddOptionToggle(Localization.LocalizeCommandOptionName("InternalEdges", 12), ref optionToggle);

      // Changing the option shows the prompt again; any other outcome ends the loop, and its
      // result is read with CommandResult.
      while (go.GetMultiple(1, 0) == GetResult.Option)
      {
        continue;
      }

      var rc = go.CommandResult();
      if (rc != Result.Success)
      {
        return rc;
      }

      double tol = doc.ModelAbsoluteTolerance;
      double angletol = doc.ModelAngleToleranceRadians;

      var rhinoView = doc.Views.ActiveView;
      if (rhinoView == null)
      {
        return Result.Failure;
      }

      // The tasks receive this ViewportInfo rather than the live view object.
      ViewportInfo viewport = new ViewportInfo(rhinoView.ActiveViewport);
      if (!viewport.IsValid)
      {
        return Result.Failure;
      }

      // The toggle is saved only after a successful pick and a valid view.
      include_creases = optionToggle.CurrentValue;
      Settings.SetBool("InternalEdges", include_creases);

      // Clearing the selection leaves only the new curves selected at the end.
      doc.Objects.UnselectAll();
      RhinoApp.WriteLine(Localization.LocalizeString("Creating silhouettes", 10));

      var tasks = new List<Task<IEnumerable<Silhouette>>>();
      var gcancel = new GetCancel();
      gcancel.SetCommandPrompt(Localization.LocalizeString("Creating silhouettes... Press Esc to cancel", 11));

      ObjRef[] refs = go.Objects();
      for (var index = 0; index < refs.Length; index++)
      {
        // Each iteration captures its own objref, so every task gets a distinct reference.
        var objref = refs[index];
        // The token goes both to Task.Run and to the computation, so Esc can stop tasks that have
        // not started as well as work in progress.
        var task = Task.Run(() => CreateSilhouettes(objref, viewport, tol, angletol, include_creases, gcancel.Token), gcancel.Token);
        tasks.Add(task);
      }

      // The handler is attached before WaitAll, which lets results be added as tasks complete.
      gcancel.TaskCompleted += OnTaskCompleted;
      var getResult = gcancel.WaitAll(tasks, doc);

      // Delete object references
      foreach (var r in refs)
      {
        // The references are disposed after WaitAll returns.
        r.Dispose();
      }

      return getResult;
    }

    private static void OnTaskCompleted(object sender, TaskCompleteEventArgs e)
    {
      var task = e.Task;

      var task_type = task as Task<IEnumerable<Silhouette>>;
      // Only tasks that ran to completion with a non-null result add curves; faulted or canceled
      // tasks add nothing.
      if (task_type != null && task_type.Status == TaskStatus.RanToCompletion)
      {
        var result = task_type.Result;
        if (result != null)
        {
          foreach (var silhouette in result)
          {
            var id = e.Doc.Objects.AddCurve(silhouette.Curve);
            e.Doc.Objects.Select(id);
          }
          e.Redraw = true;
        }
      }
    }
    private static IEnumerable<Silhouette> CreateSilhouettes(ObjRef objref, ViewportInfo viewport, double tolerance, double angleTolerance, bool includeCreases, CancellationToken cancelToken)
    {
      var rhobj = objref.Object();
      if (rhobj == null)
      {
        return null;
      }

      // The outer silhouette is always computed; creases are added as an extra flag bit.
      var type = SilhouetteType.TypeSilhouetteOuter;
      if (includeCreases)
      {
        type |= SilhouetteType.TypeCrease;
      }

      GeometryBase geom;
      var iref = rhobj as InstanceObject;
      if (iref != null)
      {
        var idef = iref.InstanceDefinition;
        if (idef == null)
        {
          return null;
        }

        var silhouettes = new List<Silhouette>();
        // A block instance is exploded into its parts and their transforms. Hidden parts and
        // unsupported geometry types are skipped, and each kept part is transformed into place
        // before its silhouettes are computed.
        iref.Explode(true, out var rhobjs, out var attr, out var xforms);
        for (var i = 0; i < rhobjs.Length; i++)
        {
          if (false == rhobjs[i].Visible) continue;
          geom = rhobjs[i].Geometry;
          var should_process =
            geom is Mesh ||
            geom is Extrusion ||
            geom is Surface ||
            geom is Brep;
          if (should_process)
          {
            geom.Transform(xforms[i]);
            silhouettes.AddRange(Silhouette.Compute(geom, type, viewport, tolerance, angleTolerance, null, cancelToken));
          }
        }
        return silhouettes;
      }

      // Objects that are not block instances are computed directly from the referenced geometry.
      geom = objref.Geometry();
      return Silhouette.Compute(geom, type, viewport, tolerance, angleTolerance, null, cancelToken);
    }
  }
}
