/*
 * Reduces a picked point cloud to a random subsample. The user gives either a number of points to
 * remove or, through the Percent option, a percentage, and either is turned into points_to_keep.
 * Subsampling runs on a background task that a GetCancel prompt waits on, with progress and Esc
 * cancellation. On success the cloud object is replaced and the removed count is reported.
 */
using Rhino;
using Rhino.Commands;
using Rhino.DocObjects;
using Rhino.Geometry;
using Rhino.Input;
using Rhino.Input.Custom;
using Rhino.UI;
using System.Threading.Tasks;

namespace Commands.Commands
{
  public class DecimateCommand : Command
  {
    public override string EnglishName
    {
      get { return LOC.COMMANDNAME("ReducePointCloud"); }
    }

    protected override Result RunCommand(RhinoDoc doc, RunMode mode)
    {
      GetObject go = new GetObject();
      go.SetCommandPrompt(Localization.LocalizeString("Select point cloud to reduce", 2107));
      go.GeometryFilter = ObjectType.PointSet;
      go.SubObjectSelect = false;
      go.Get();

      if (go.CommandResult() != Result.Success)
        return go.CommandResult();

      var objref = go.Object(0);
      var point_cloud = objref.PointCloud();
      if (null == point_cloud)
        return Result.Failure;

      int count = point_cloud.Count;
      var prompt = string.Format(Localization.LocalizeString("Point cloud has {0} points. Number of points to remove", 2110), count);

      int points_to_keep = count;
      GetInteger gi = new GetInteger();
      gi.SetCommandPrompt(prompt);
      // The limits 1 and count-1 mean at least one point is removed and at least one is kept.
      gi.SetLowerLimit(1, false);
      gi.SetUpperLimit(count - 1, false);
      gi.AddOption(Localization.LocalizeString("Percent", 2555));

      if (gi.Get() == GetResult.Option)
      {
        prompt = string.Format(Localization.LocalizeString("Point cloud has {0} points. Percentage of points to remove", 2556), count);
        GetNumber gn = new GetNumber();
        gn.SetCommandPrompt(prompt);
        gn.SetLowerLimit(0, true);
        gn.SetUpperLimit(100, true);
        gn.Get();

        if (gn.CommandResult() != Result.Success)
          return gn.CommandResult();

        // Worked example: 1000 points at 25% gives 0.25, so 250 are deleted and 750 kept. The cast
        // truncates: 33.3% of 10 removes 3.
        double number = gn.Number() / 100;
        int deleteCount = (int)(count * number);
        points_to_keep -= deleteCount;
      }
      else
      {
        if (gi.CommandResult() != Result.Success)
          return gi.CommandResult();

        points_to_keep = count - gi.Number();
      }

      // Results such as 0% (keeping all) or 100% (keeping none) return Nothing without changing
      // the cloud.
      if (points_to_keep <= 0 || points_to_keep >= count)
        return Result.Nothing;

      GetCancel gc = new GetCancel();
      gc.SetCommandPrompt(Localization.LocalizeString("Reducing point cloud. Press Esc to cancel", 2112));
      gc.ProgressReporting = true;

      // The token goes both to the subsample call and to Task.Run, so Esc can stop the work before
      // it starts or while it runs.
      var task = Task.Run(() => point_cloud.GetRandomSubsample((uint)points_to_keep, gc.Token, gc.Progress),
        gc.Token);
      // Waits on the task while showing progress. Any result other than Success leaves the
      // document unchanged.
      var rc = gc.Wait(task, doc);

      if (rc == Result.Success)
      {
        var reduced_cloud = task.Result;
        // Only a non-null, valid result replaces the original cloud.
        if (reduced_cloud?.IsValid == true)
        {
          doc.Objects.Replace(objref, reduced_cloud);
          doc.Views.Redraw();

          // The reported number comes from the requested keep count, not from the returned cloud's
          // count.
          int num_removed = count - points_to_keep;
          if (1 == num_removed)
            prompt = Localization.LocalizeString("1 point removed from point cloud.", 2116);
          else
            prompt = string.Format(Localization.LocalizeString("{0} points removed from point cloud.", 2118), num_removed);
          RhinoApp.WriteLine(prompt);
        }
      }

      return rc;
    }
  }
}
