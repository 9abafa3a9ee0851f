using Rhino.Display;
using Rhino.DocObjects;
using System;
using System.Linq;
using Rhino;
using Rhino.Commands;
using Rhino.UI;

namespace Commands.Commands.Layouts
{
  /// <summary>Represents the Rhino SetActiveLayout command.</summary>
  [CommandStyle(Style.Transparent | Style.DoNotRepeat | Style.NotUndoable | (Style)32)]
  public class SetActiveLayoutCommand : Command
  {
    /// <summary>
    /// Instance always refers to the most recently constructed command object.
    /// </summary>
    public SetActiveLayoutCommand()
    {
      Instance = this;
      PageViewRuntimeSerialNumber = 0;
    }

    /// <summary>The one and only instance of this command.</summary>
    public static SetActiveLayoutCommand Instance { get; private set; }

    /// <summary>The command English name.</summary>
    public override string EnglishName => LOC.COMMANDNAME("SetActiveLayout");

    public uint PageViewRuntimeSerialNumber { get; set; }

    protected override Result RunCommand(RhinoDoc doc, RunMode mode)
    {
      // See if the app setting contains the Runtime serial number
      // of the layout that should get activated
      var active_layout_sn = PersistentSettings.RhinoAppSettings.GetUnsignedInteger("ActiveLayout", 0u);
      // A nonzero app setting overrides the property. Zero keeps any serial number already
      // assigned through Instance.
      if (active_layout_sn != 0u)
        PageViewRuntimeSerialNumber = active_layout_sn;

      // This command is in the middle of a command alias, and since we don't
      // want the list of aliases to grow, make sure it is not remembered by
      // the command history.
      if (!m_run_once)
      {
        // This runs once per process because m_run_once is static.
        var never_repeat_list = Rhino.ApplicationSettings.NeverRepeatList.CommandNames().ToList();

        if (!never_repeat_list.Contains(EnglishName))
        {
          never_repeat_list.Add(EnglishName);
          Rhino.ApplicationSettings.NeverRepeatList.SetList(never_repeat_list.ToArray());
        }
        m_run_once = true;
      }

      // Find the page view and make it active
      if (PageViewRuntimeSerialNumber > 0)
      {
        var page_views = doc.Views.GetPageViews();
        if (page_views != null && page_views.Length != 0)
        {
          RhinoPageView page_view = page_views.FirstOrDefault(m => m.RuntimeSerialNumber == PageViewRuntimeSerialNumber);
          // If no page view matches, the active view stays unchanged.
          if (page_view is not null)
            doc.Views.ActiveView = page_view;
        }
        // Cleared after every attempt, found or not, so a later run does not reuse a stale serial
        // number.
        PageViewRuntimeSerialNumber = 0;
      }

      return Result.Success;
    }

    static bool m_run_once;
  }
}
