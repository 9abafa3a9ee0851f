/*
 * Provides hidden commands that hide every visible container or every visible dock bar after three
 * confirmations, plus one that opens the dock bar browser. Both hiding commands defer layout
 * recalculation to a single call after their loop. That call is made only when at least one hidden
 * bar was docked rather than floating.
 */
using Rhino;
using Rhino.Commands;
using Rhino.UI.Internal.TabPanels;
using LOC = Rhino.UI.LOC;

namespace Commands.Commands.TabPanels
{
  [CommandStyle(Style.Hidden)]
  public class CloseAllContainersCommand : Command
  {
    public override string EnglishName => LOC.COMMANDNAME("CloseAllContainers");

    protected override Result RunCommand(RhinoDoc doc, RunMode mode)
    {
      if (!CloseAllExtensions.UserIsReallyReallySure())
        return Result.Cancel;

      bool recalcRequired = false;
      // The second item of each entry is used as the runtime id; an id that no longer resolves to
      // a collection is skipped.
      foreach (var id in TabPanelCollections.GetListOfCollections())
      {
        var coll = TabPanelCollections.FromRuntimeId(id.Item2);
        if (coll is null)
          continue;

        var state = coll.State(doc);

        if (!state.IsVisible) // Is it currently shown/hidden?
          continue;

        // Hide it, and check to see if we can keep calling Recalculate below for a batch update
        if (TabPanelDockBars.Show(doc, coll.DockBarId, false) && coll.State(doc).IsDocked)
          recalcRequired = true;
      }

      if (recalcRequired)
        TabPanelDockBars.RecalculateRhinoLayout(doc);

      return Result.Success;
    }
  }

  [CommandStyle(Style.Hidden)]
  public class CloseAllDockBarsCommand : Command
  {
    public override string EnglishName => LOC.COMMANDNAME("CloseAllDockBars");

    protected override Result RunCommand(RhinoDoc doc, RunMode mode)
    {
      if (!CloseAllExtensions.UserIsReallyReallySure())
        return Result.Cancel;

      bool recalcRequired = false;
      // The command-line dock bar is never hidden; every other visible bar is.
      TabPanelDockBars.Enumerate((id, bar) =>
      {
        if (bar.IsCommandDockBar)
          return;

        if (!bar.Visible(doc)) // Is it currently shown/hidden?
          return;

        // Hide it, and check to see if we can keep calling Recalculate below for a batch update
        if (TabPanelDockBars.Show(doc, id, false) && (bar.DockLocation(doc) != LegacyDockBarMacroArea.Floating))
          recalcRequired = true;
      });

      if (recalcRequired)
        TabPanelDockBars.RecalculateRhinoLayout(doc);

      return Result.Success;
    }
  }

  static class CloseAllExtensions
  {
    /// <summary>
    /// Asks three yes/no questions in a row, each defaulting to no. Cancelling any of them, or
    /// answering no, returns false at once, so true needs three explicit yes answers.
    /// </summary>
    public static bool UserIsReallyReallySure()
    {
      bool yes1 = false;
      bool yes2 = false;

      // Be pretty sure...
      if (Rhino.Input.RhinoGet.GetBool("Are you sure?", false, "no", "yes", ref yes1) == Result.Cancel)
        return false;

      if (!yes1)
        return false;

      // Be really sure...
      if (Rhino.Input.RhinoGet.GetBool("Are you really sure?", false, "no", "yes", ref yes2) == Result.Cancel)
        return false;

      if (!yes2)
        return false;

      bool yes3 = false;
      // Really, really sure...
      if (Rhino.Input.RhinoGet.GetBool("Are you really, really sure?", false, "no", "yes", ref yes3) == Result.Cancel)
        return false;

      if (!yes3)
        return false;

      return true;
    }
  }

  [CommandStyle(Style.Hidden)]
  public class TabPanelDockBarsCommand : Command
  {
    public override string EnglishName => LOC.COMMANDNAME("DockBars");

    protected override Result RunCommand(RhinoDoc doc, RunMode mode)
    {
      // Opens the dock bar browser for the document and returns its result.
      return TabPanelDockBarsBrowser.Browse(doc, null);
    }
  }
}
