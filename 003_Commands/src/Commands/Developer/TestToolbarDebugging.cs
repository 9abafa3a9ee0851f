/*
 * For each toolbar file controller, walks its icon table and counts entries whose key differs from
 * the Id of the entry's own controller. Mismatches where that Id is not empty are also counted
 * separately. Files with any mismatch write both counts to debug output.
 */
using System;
using Rhino;
using Rhino.Commands;
using Rhino.Display;
using Rhino.Runtime;
using Rhino.UI;
using Rhino.UI.Internal.TabPanels;
using Rhino.Geometry;

namespace Commands.Commands.Developer
{
  [CommandStyle(Style.Hidden)]
  public class TestToolbarDebugging : Command
  {
    public override string EnglishName => "TestToolbarDebugging";

    protected override Result RunCommand(RhinoDoc doc, RunMode mode)
    {
      var controllerList = ToolBarFileController.GetControllerList();
      foreach (var fileController in controllerList)
      {
        var mismatchCount = 0;
        var realGuidDifferenceCount = 0;
        fileController.Icons.Iterate((id, controller) =>
        {
          if (controller.Id != id)
          {
            mismatchCount++;
            // A mismatch whose controller Id is empty counts only toward mismatchCount.
            if (controller.Id != Guid.Empty)
              realGuidDifferenceCount++;
          }
        });
        // Files with no mismatches produce no output.
        if (0 < mismatchCount)
        {
          HostUtils.DebugString($"mismatch count = {mismatchCount}; real guid diff = {realGuidDifferenceCount}");
        }
      }
      return Result.Success;
    }

  }

}
