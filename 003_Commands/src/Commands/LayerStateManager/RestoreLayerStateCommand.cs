/*
 * A hidden, transparent command that restores a named layer state set up beforehand by other code.
 * The caller reaches the single registered object through Instance, fills Name, Properties and
 * either ViewportIds or ActiveViewportId, and then runs the command. After a restore attempt,
 * RunCommand calls Clear, so each setup is used for only one run.
 */
using System;
using System.Collections.Generic;

namespace Commands.Commands.LayerStateManager
{
  [System.Runtime.InteropServices.Guid("14FC5AD1-F914-4DCC-B95C-62F16C1AB02F")]
  [Rhino.Commands.CommandStyleAttribute(Rhino.Commands.Style.Hidden | Rhino.Commands.Style.Transparent | Rhino.Commands.Style.DoNotRepeat)]
  public class RestoreLayerStateCommand : Rhino.Commands.Command
  {
    public RestoreLayerStateCommand()
    {
      Instance = this;
    }

    /// <summary>
    /// Set by the constructor, so it refers to the most recently constructed command.
    /// </summary>
    public static RestoreLayerStateCommand Instance { get; private set; }

    public override string EnglishName => Rhino.UI.LOC.COMMANDNAME("RestoreLayerState");

    public string Name;
    public Rhino.DocObjects.Tables.RestoreLayerProperties Properties;
    public System.Guid ActiveViewportId = System.Guid.Empty;
    public System.Collections.Generic.List<System.Guid> ViewportIds = new System.Collections.Generic.List<System.Guid>();

    public void Clear()
    {
      Name = null;
      Properties = Rhino.DocObjects.Tables.RestoreLayerProperties.None;
      ActiveViewportId = System.Guid.Empty;
      // Recreates the list if a caller set it to null, so Clear always leaves an empty list.
      if (ViewportIds == null)
        ViewportIds = new System.Collections.Generic.List<Guid>();
      ViewportIds.Clear();
    }

    protected override Rhino.Commands.Result RunCommand(Rhino.RhinoDoc doc, Rhino.Commands.RunMode mode)
    {
      // With no name or no properties to restore, it returns Nothing and leaves the setup in
      // place.
      if (string.IsNullOrEmpty(Name) || Properties == Rhino.DocObjects.Tables.RestoreLayerProperties.None)
        return Rhino.Commands.Result.Nothing;

      if (null!=ViewportIds && ViewportIds.Count > 0)
      {
        int restore_count = 0;
        // Restores into each listed viewport and counts the successes. For example, three detail
        // ids with two successes print "restored to 2 details". If nothing succeeds, no message is
        // printed.
        foreach(var viewport_id in ViewportIds)
        {
          if (doc.NamedLayerStates.Restore(Name, Properties, viewport_id))
            restore_count++;
        }
        if (restore_count>0)
        {
          string msg;
          if (restore_count == 1)
            msg = System.String.Format(Rhino.UI.Localization.LocalizeString("Layer state \"{0}\" restored to 1 detail.", 2108), Name);
          else
            msg = System.String.Format(Rhino.UI.Localization.LocalizeString("Layer state \"{0}\" restored to {1} details.", 2109), Name, restore_count);
          Rhino.RhinoApp.WriteLine(msg);
        }
      }
      else
      {
        // With no viewport list, it restores only to ActiveViewportId, which Clear resets to
        // Guid.Empty.
        if (doc.NamedLayerStates.Restore(Name, Properties, ActiveViewportId))
          Rhino.RhinoApp.WriteLine(System.String.Format(Rhino.UI.Localization.LocalizeString("Layer state \"{0}\" restored.", 2015), Name));
      }
      
      doc.Views.Redraw();
      Clear();

      // Returns Success even when no restore succeeded.
      return Rhino.Commands.Result.Success;
    }
  }
}
