/*
 * Lets the user pick clipping planes and then edit their depth value and depth-enabled flag
 * through command-line options. Before prompting, it compares every selected plane with the first
 * one to mark each option as varying when values differ. Each option the user sets is written at
 * once to every selected clipping plane, followed by a redraw. All edits happen inside one undo
 * record, and the loop ends on any result other than an option.
 */
using System;
using System.Linq;
using Rhino;
using Rhino.Commands;
using Rhino.DocObjects;
using Rhino.Geometry;
using Rhino.Input;
using Rhino.Input.Custom;
using Rhino.UI;

namespace Commands.Commands.TestCommands
{
  [CommandStyle(Style.Hidden)]
  public class ClippingDepth : Command
  {
    public override string EnglishName => LOC.COMMANDNAME("ClippingPlaneDepth");

    protected override Result RunCommand(Rhino.RhinoDoc doc, RunMode mode)
    {
      var go = new GetObject();
      go.SetCommandPrompt(LOC.STR("Select clipping planes"));
      // At least one object is required and there is no upper limit.
      go.GetMultiple(1, 0);
      if (go.Result() != GetResult.Object)
        return Result.Cancel;

      var objrefs = go.Objects();
      // The first clipping plane picked supplies the starting values; other objects are skipped.
      var first = objrefs.Select(o => o?.Object() as ClippingPlaneObject).FirstOrDefault(p => p != null);
      if (null == first)
        return Result.Cancel;

      double depth = first.ClippingPlaneGeometry.PlaneDepth;
      bool enabled = first.ClippingPlaneGeometry.PlaneDepthEnabled;
      bool varies_depth = false;
      bool varies_enabled = false;
      // Each plane is compared with the first; for example, depths 2.0, 2.0 and 3.5 set
      // varies_depth on the third, and the loop exits early once both flags are set.
      foreach (var objref in objrefs)
      {
        var clip = objref.Object() as ClippingPlaneObject;
        if (null != clip)
        {
          if (!varies_depth && !RhinoMath.EpsilonEquals(clip.ClippingPlaneGeometry.PlaneDepth, first.ClippingPlaneGeometry.PlaneDepth, RhinoMath.ZeroTolerance))
            varies_depth = true;
          if (!varies_enabled && first.ClippingPlaneGeometry.PlaneDepthEnabled != clip.ClippingPlaneGeometry.PlaneDepthEnabled)
            varies_enabled = true;
          if (varies_depth && varies_enabled)
            break;
        }
      }

      var option_on = LOC.STR("On");
      var option_off = LOC.STR("Off");

      // Every change made during the option loop falls under this one record, so a single undo
      // reverts them all.
      using (new Rhino.RhinoDocUndoRecord(doc, LOC.STR("Clipping Plane Depth")))
      {
        // Depth may not go below zero and has no practical upper limit.
        var double_depth = new OptionDouble(depth, 0.0, double.MaxValue);
        var toggle_depth = new OptionToggle(enabled, option_off, option_on);

        var go_depth = new GetOption();
        go_depth.SetCommandPrompt(LOC.STR("Select clipping depth options"));

        while (true)
        {
          // The options are cleared and added again on every pass of the loop.
          go_depth.ClearCommandOptions();

          var depth_index = go_depth.AddOptionDouble(LOC.STR("Depth"), ref double_depth);
          go_depth.SetOptionVaries(depth_index, varies_depth);

          var enable_index = go_depth.AddOptionToggle(LOC.STR("DepthEnabled"), ref toggle_depth);
          go_depth.SetOptionVaries(enable_index, varies_enabled);

          var result = go_depth.Get();

          // Enter, Escape or any other non-option result ends the loop; changes already applied
          // are kept and the command still returns success.
          if (result != GetResult.Option)
          {
            break;
          }

          foreach (var objref in objrefs)
          {
            if (objref.Object() is ClippingPlaneObject clip)
            {
              // Only the property of the option just chosen is written, so the other property
              // keeps each plane's own value.
              if (go_depth.OptionIndex() == depth_index)
                clip.ClippingPlaneGeometry.PlaneDepth = double_depth.CurrentValue;
              if (go_depth.OptionIndex() == enable_index)
                clip.ClippingPlaneGeometry.PlaneDepthEnabled = toggle_depth.CurrentValue;
              clip.CommitChanges();
              doc.Objects.Replace(objref, clip);
            }
          }

          doc.Views.Redraw();
        }
      }

      return Result.Success;
    }
  }
}
