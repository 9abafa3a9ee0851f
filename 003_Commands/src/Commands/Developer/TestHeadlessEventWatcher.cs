/*
 * Checks which event sources report activity in headless documents. An EventWatcher built with
 * true and one built with false, plus a handler on the static RhinoDoc.AddRhinoObject event, each
 * count events whose document is headless. The command creates a headless document, adds three
 * points, deletes one and disposes the document. It then compares the counts: only the
 * headless-aware watcher should have seen the adds, the delete and the close.
 */
using System;
using System.Collections.Generic;
using Rhino;
using Rhino.Commands;
using Rhino.DocObjects;
using Rhino.Geometry;
using Rhino.Input;
using Rhino.Input.Custom;

namespace Commands.Commands.Developer
{
  [CommandStyle(Style.ScriptRunner)]
  public class TestHeadlessEventWatcher : Command
  {
    public override string EnglishName => "TestHeadlessEventWatcher";

    /// <summary>
    /// Prints one PASS or FAIL line and returns the result, so callers can fold it into a running
    /// total with &amp;=.
    /// </summary>
    static bool Check(string name, bool pass)
    {
      RhinoApp.WriteLine("  {0} -> {1}", name, pass ? "PASS" : "FAIL");
      return pass;
    }

    protected override Result RunCommand(RhinoDoc doc, RunMode mode)
    {
      RhinoApp.WriteLine("{0}:", EnglishName);

      // One counter per handler. Each handler counts only events from headless documents, so
      // activity in normal documents during the test does not change the totals.
      int hwNew = 0, hwClose = 0, hwAdd = 0, hwDelete = 0, nwAdd = 0, staticHeadlessAdd = 0;

      EventHandler<RhinoObjectEventArgs> staticHeadlessAdds = (s, e) =>
      {
        if (e.TheObject?.Document?.IsHeadless == true)
          staticHeadlessAdd++;
      };
      RhinoDoc.AddRhinoObject += staticHeadlessAdds;

      // The watchers sit in using blocks and the static handler is removed in finally, so the
      // early return at the failed create still detaches all handlers.
      using (var headlessWatcher = new EventWatcher(true))
      using (var normalWatcher = new EventWatcher(false))
      {
        bool success = true;
        try
        {
          // Headless-aware watcher: headless documents are visible.
          headlessWatcher.NewDocument += (s, e) => { if (e.Document?.IsHeadless == true) hwNew++; };
          headlessWatcher.CloseDocument += (s, e) => { if (e.Document?.IsHeadless == true) hwClose++; };
          headlessWatcher.AddRhinoObject += (s, e) => { if (e.TheObject?.Document?.IsHeadless == true) hwAdd++; };
          headlessWatcher.DeleteRhinoObject += (s, e) => { if (e.TheObject?.Document?.IsHeadless == true) hwDelete++; };

          // Traditional watcher: headless documents are invisible.
          normalWatcher.AddRhinoObject += (s, e) => { if (e.TheObject?.Document?.IsHeadless == true) nwAdd++; };

          var headless = RhinoDoc.CreateHeadless(null);
          if (headless == null)
          {
            RhinoApp.WriteLine("{0}: FAILED to create headless document", EnglishName);
            return Result.Failure;
          }

          var ids = new List<Guid>();
          // Three AddPoint calls and one Delete give the expected totals: 3 adds and 1 delete.
          // Disposing the document should raise CloseDocument at least once.
          for (int i = 0; i < 3; i++)
            ids.Add(headless.Objects.AddPoint(new Point3d(i, 0, 0)));
          headless.Objects.Delete(ids[0], true);
          headless.Dispose();

          // NewDocument is not posted for CreateHeadless on Windows, so its count is informational only.
          RhinoApp.WriteLine("  (info) headless-aware watcher NewDocument count = {0} (not posted for CreateHeadless on Windows)", hwNew);
          success &= Check($"headless-aware watcher saw {3} AddRhinoObject", hwAdd == 3);
          success &= Check("headless-aware watcher saw 1 DeleteRhinoObject", hwDelete == 1);
          success &= Check("headless-aware watcher saw CloseDocument", hwClose >= 1);
          success &= Check("non-headless instance watcher saw no headless adds", nwAdd == 0);
          success &= Check("legacy static event saw no headless adds", staticHeadlessAdd == 0);
        }
        finally
        {
          // The static event is process-wide, so the lambda and its captured counter must be
          // unhooked or they would outlive the command.
          RhinoDoc.AddRhinoObject -= staticHeadlessAdds;
        }

        RhinoApp.WriteLine("{0}: {1}", EnglishName, success ? "ALL PASS" : "FAILED");
        return success ? Result.Success : Result.Failure;
      }
    }
  }
}
