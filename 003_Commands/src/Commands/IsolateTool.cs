/*
 * Four commands that isolate a selection by hiding or locking everything else, and undo that.
 * Isolate hides the other visible objects in the active space and tags each hide with one of two
 * hide-group names. Unisolate uses those names to tell plain hides from locked objects that were
 * unlocked first and must be relocked. IsolateLock runs the Invert and Lock scripts with its own
 * name, which UnisolateLock passes to Unlock. These tag strings are the only link within each
 * pair, so changing one stops earlier hides or locks from being restored.
 */
using System;
using System.Collections.Generic;
using Rhino;
using Rhino.Commands;
using Rhino.Display;
using Rhino.DocObjects;
using Rhino.Geometry;
using Rhino.Input;
using Rhino.Input.Custom;
using Rhino.UI;

namespace Commands.Commands
{
  [CommandStyle(Style.ScriptRunner)]
  public class IsolateCommand : Command
  {
    public override string EnglishName => LOC.COMMANDNAME("Isolate");
    /// <summary>
    /// Hide-group tag for objects Isolate hid directly; Unisolate only shows objects carrying it.
    /// </summary>
    public static string HideName => "$$Isolate$$";
    /// <summary>
    /// Tag for objects that were locked and got unlocked before hiding, so Unisolate relocks them
    /// after showing.
    /// </summary>
    public static string HideNameWithLockOverride => "$$Isolate_LockOverride$$";

    protected override Result RunCommand(RhinoDoc doc, RunMode mode)
    {
      // Defaults to No, so interactive runs keep locked objects visible; only scripted runs prompt
      // for it.
      var hideLocked = new OptionToggle(false, Localization.LocalizeCommandOptionValue("No", 3624), Localization.LocalizeCommandOptionValue("Yes", 3625));
      var go = new GetObject();
      go.SetCommandPrompt(Localization.LocalizeString("Select objects to isolate", 248));
      go.GroupSelect = true;
      go.SubObjectSelect = false;
      go.GetMultiple(1, 0);
      if (go.CommandResult() != Result.Success)
        return go.CommandResult();

      // In scripted runs, each option click loops back to Get until Enter or Cancel ends the
      // prompt.
      if (mode != RunMode.Interactive)
      {
        var go_confirm = new GetOption();
        go_confirm.SetCommandPrompt(Localization.LocalizeString("Press Enter when done", 3620));
        go_confirm.AcceptNothing(true);

        go_confirm.AddOptionToggle(Localization.LocalizeCommandOptionName("HideLockedObjects", 3623), ref hideLocked);

        GetResult res;
        do
        {
          res = go_confirm.Get();
        } while (res == GetResult.Option);
        if (res == GetResult.Cancel)
          return Result.Cancel;
      }

      var selected_oids = new HashSet<Guid>();
      for (int i = 0; i < go.ObjectCount; i++)
      {
        var obj_ref = go.Object(i);
        var rh_obj = obj_ref.Object();
        var oid = rh_obj.Attributes.ObjectId;
        selected_oids.Add(oid);
      }

      // None is treated as model space so the enumerator filter below always has a concrete space.
      var active_space = doc.ActiveSpace;
      if (ActiveSpace.None == active_space)
        active_space = ActiveSpace.ModelSpace;

      var active_view = doc.Views.ActiveView;
      var active_view_port_id = (null != active_view) ? active_view.ActiveViewportID : Guid.Empty;

      var layout_view_port_id = Guid.Empty;
      // On a page layout, only objects belonging to the layout's main viewport are considered;
      // elsewhere the id stays empty and that check is skipped.
      if (ActiveSpace.PageLayout == active_space)
      {
        var page_view = active_view as RhinoPageView;
        if (null != page_view)
          layout_view_port_id = page_view.MainViewport.Id;
      }

      // Redraw is suspended so the many hides produce a single refresh when it is re-enabled.
      doc.Views.RedrawEnabled = false;

      var settings = new ObjectEnumeratorSettings();
      settings.NormalObjects = true;
      settings.LockedObjects = true;
      // Already hidden objects are left out of the enumeration, so they are never counted or
      // tagged.
      settings.HiddenObjects = false;
      settings.ActiveObjects = true;
      settings.ReferenceObjects = true;
      settings.IncludeLights = true;
      settings.SpaceFilter = active_space;

      int hidden_count = 0, locked_count = 0;
      foreach (var rh_obj in doc.Objects.GetObjectList(settings))
      {
        if (null == rh_obj)
          continue;

        // Skip it if it is hidden or was selected.
        var oid = rh_obj.Attributes.ObjectId;
        if (rh_obj.IsHidden || selected_oids.Contains(oid))
          continue;

        if (Guid.Empty != layout_view_port_id && rh_obj.Attributes.ViewportId != layout_view_port_id)
          continue;

        // Objects on an off layer, or on a layer hidden in the active viewport, are skipped as
        // they are not visible anyway; objects on a locked layer are treated like locked objects.
        var rh_layer = doc.Layers[rh_obj.Attributes.LayerIndex];
        bool unisolate_lock = (rh_layer != null) && rh_layer.IsLocked;
        if (null != rh_layer && (!rh_layer.IsVisible || (Guid.Empty != active_view_port_id && !rh_layer.PerViewportIsVisible(active_view_port_id))))
          continue;

        // Example: with HideLockedObjects set to No, an object on a locked layer adds to
        // locked_count and stays visible. With Yes, a locked object is unlocked and tagged with
        // the override name, while an object that is only on a locked layer gets the plain name.
        if (rh_obj.IsLocked || unisolate_lock)
        {
          if (hideLocked.CurrentValue)
          {
            if (rh_obj.IsLocked)
            {
              doc.Objects.Unlock(rh_obj.Attributes.ObjectId, true);
              doc.Objects.Hide(rh_obj.Attributes.ObjectId, true, HideNameWithLockOverride);
            }
            else
            {
              doc.Objects.Hide(rh_obj.Attributes.ObjectId, true, HideName);
            }

            hidden_count++;
          }
          else
          {
            locked_count++;
          }
        }
        else
        {
          doc.Objects.Hide(rh_obj.Attributes.ObjectId, true, HideName);
          hidden_count++;
        }
      }

      // Preselected objects are selected again so the user's selection is kept after the command.
      if (go.ObjectsWerePreselected)
      {
        for (int i = 0; i < go.ObjectCount; i++)
        {
          var obj_ref = go.Object(i);
          var rh_obj = obj_ref.Object();
          rh_obj?.Select(true);
        }
      }

      doc.Views.RedrawEnabled = true;

      if (locked_count > 0)
        RhinoApp.WriteLine(string.Format(Localization.LocalizeString("{0} objects hidden. Could not hide {1} locked objects.", 3621), hidden_count, locked_count));
      else
        RhinoApp.WriteLine(string.Format(Localization.LocalizeString("{0} objects hidden.", 3622), hidden_count));
      return Result.Success;
    }
  }

  /// <summary>
  /// Reverses Isolate by scanning all objects, hidden ones included, and acting only on those
  /// tagged with Isolate's names; other hide groups are left alone.
  /// </summary>
  [CommandStyle(Style.ScriptRunner)]
  public class SampleCsUnisolate : Command
  {
    public override string EnglishName => LOC.COMMANDNAME("Unisolate");

    protected override Result RunCommand(RhinoDoc doc, RunMode mode)
    {
      var settings = new ObjectEnumeratorSettings();
      settings.NormalObjects = true;
      settings.LockedObjects = true;
      settings.HiddenObjects = true;
      settings.ActiveObjects = true;
      settings.ReferenceObjects = true;
      settings.IncludeLights = true;

      foreach (var rh_obj in doc.Objects.GetObjectList(settings))
      {
        if (null == rh_obj)
          continue;

        var hide_group_name = rh_obj.HideGroupName;
        if (null == hide_group_name)
          continue;

        if (hide_group_name == IsolateCommand.HideName)
        {
          doc.Objects.Show(rh_obj, true);
          // Clearing the tag keeps a later Unisolate from acting on this object again.
          rh_obj.RemoveHideGroup();
        }
        else if (hide_group_name == IsolateCommand.HideNameWithLockOverride)
        {
          doc.Objects.Show(rh_obj, true);
          // Lock follows Show here, restoring the locked state that Isolate removed.
          doc.Objects.Lock(rh_obj, true);
          rh_obj.RemoveHideGroup();
        }
      }
      return Result.Success;
    }
  }

  [CommandStyle(Style.ScriptRunner)]
  public class IsolateLockCommand : Command
  {
    public override string EnglishName => LOC.COMMANDNAME("IsolateLock");
    public static string LockName => "$$IsolateLock$$";

    protected override Result RunCommand(RhinoDoc doc, RunMode mode)
    {
      // Check how many objects are visible and lockable in doc.
      var settings = new ObjectEnumeratorSettings();
      settings.NormalObjects = true;
      settings.LockedObjects = false;
      settings.HiddenObjects = false;
      settings.ActiveObjects = true;
      settings.ReferenceObjects = true;

      // Counts visible, unlocked objects; selecting exactly that many means nothing would be left
      // to lock.
      int visible_count = doc.Objects.FindByFilter(settings).Length;

      var go = new GetObject();
      go.SetCommandPrompt(Localization.LocalizeString("Select objects to isolate lock", 291));
      go.GroupSelect = true;
      go.SubObjectSelect = false;
      go.GetMultiple(1, 0);
      if (go.CommandResult() != Result.Success)
        return go.CommandResult();

      // If all visible objects were selected, then there is no need to isolate anything.
      if (go.ObjectCount == visible_count)
      {
        RhinoApp.WriteLine(Localization.LocalizeString("Unable to isolate lock, all objects were selected.", 1266));
        return Result.Nothing;
      }

      // Select the chosen objects so they are not locked while isolating.
      for (int i = 0; i < go.ObjectCount; i++)
      {
        var obj_ref = go.Object(i);
        var rh_obj = obj_ref.Object();
        rh_obj?.Select(true);
      }

      doc.Views.RedrawEnabled = false;
      // Invert runs before Lock so the lock applies to the objects outside the chosen set, under
      // the name LockName.
      RhinoApp.RunScript("_-Invert", false);
      RhinoApp.RunScript("_-Lock " + LockName, false);

      if (go.ObjectsWerePreselected)
      {
        for (int i = 0; i < go.ObjectCount; i++)
        {
          var obj_ref = go.Object(i);
          var rh_obj = obj_ref.Object();
          rh_obj?.Select(true);
        }
      }

      doc.Views.RedrawEnabled = true;

      return Result.Success;
    }
  }

  [CommandStyle(Style.ScriptRunner)]
  public class SampleCsUnisolateLock : Command
  {
    public override string EnglishName => LOC.COMMANDNAME("UnisolateLock");

    protected override Result RunCommand(RhinoDoc doc, RunMode mode)
    {
      // Passes the same name that IsolateLock used when locking.
      RhinoApp.RunScript("_-Unlock " + IsolateLockCommand.LockName, false);
      return Result.Success;
    }
  }
}
