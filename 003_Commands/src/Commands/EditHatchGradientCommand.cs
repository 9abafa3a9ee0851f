/*
 * Runs an interactive command that edits the gradient fill of one or more hatches, applying each
 * change straight to the document hatches and putting the original gradients back unless the
 * command is accepted. One working ColorGradient is shared by the command loop, the display
 * conduit and the grips. Grips and the properties panel change it and then call TimeoutActiveGet,
 * so the command's GetOption returns Timeout and the loop reapplies the gradient and resyncs the
 * grips. GradientAnchorGrip handles the two ends of the gradient line, GradientStopGrip handles
 * each interior stop, and GradientHatchDisplay draws the line, the radial circle and the stop
 * markers. When the loop ends, all grips and panel handlers are removed before the hatches are
 * either restored or finalized.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Linq;
using Eto.Forms;
using Rhino;
using Rhino.Commands;
using Rhino.Display;
using Rhino.DocObjects;
using Rhino.Geometry;
using Rhino.Input;
using Rhino.Input.Custom;
using Rhino.UI;
using Rhino.UI.ViewModels;

namespace Commands.Commands
{
  // ── Command ──────────────────────────────────────────────────────────────────

  public class EditHatchGradientCommand : Rhino.Commands.Command
  {
    public override string EnglishName
    {
      get { return "EditHatchGradient"; }
    }

    /// <summary>
    /// Collects the hatches and seeds the working gradient, then loops on a GetOption until Enter
    /// accepts or the user cancels; grip and panel callbacks run while Get() is waiting.
    /// </summary>
    protected override Result RunCommand(RhinoDoc doc, RunMode mode)
    {
      // The properties-panel view model may be absent; every use below is null-guarded, so the
      // command also runs when no panel is registered.
      var view_model = doc.RuntimeData
        .TryGetValue<Rhino.UI.ViewModels.HatchObjectPropertiesViewModel>(
          typeof(Rhino.UI.ViewModels.HatchObjectPropertiesViewModel));

      // Preselected hatches are used first; objects without hatch geometry are dropped, so later
      // HatchGeometry accesses always have an object.
      var selected_hatches = doc.Objects
        .GetObjectsByType<HatchObject>(new ObjectEnumeratorSettings { SelectedObjectsFilter = true })
        .Where(h => h?.HatchGeometry != null)
        .ToArray();

      if (selected_hatches.Length == 0)
      {
        var get = new GetObject();
        get.SetCommandPrompt(Localization.LocalizeString("Select hatches", 1756));
        get.GeometryFilter = ObjectType.Hatch;
        // Minimum one hatch with no upper limit; any result other than an object cancels before
        // anything in the document is changed.
        get.GetMultiple(1, 0);
        if (get.Result() != GetResult.Object)
          return Result.Cancel;

        selected_hatches = get.Objects()
          .Select(o => o.Object() as HatchObject)
          .Where(h => h?.HatchGeometry != null)
          .ToArray();

        if (selected_hatches.Length == 0)
          return Result.Cancel;
      }

      bool gradient_enabled;
      ColorGradient working;
      // The primary hatch supplies the starting gradient, the plane and the seed color: the first
      // selected hatch that already has a gradient fill, otherwise the first hatch.
      HatchObject primary = selected_hatches.FirstOrDefault(h => h.HatchGeometry.GetGradientFill() != null)
                         ?? selected_hatches[0];

      if (primary.HatchGeometry == null)
        return Result.Failure;

      // Snapshot of each hatch id and a copy of its gradient, null when it has none, taken before
      // anything is applied; the cancel path restores from it and the accept path compares against
      // it.
      var original_hatch_data = selected_hatches
        .Where(h => h.HatchGeometry != null)
        .Select(h => (h.Id, DuplicateGradient(h.HatchGeometry.GetGradientFill())))
        .ToArray();

      if (original_hatch_data.Length == 0)
        return Result.Failure;

      var src = primary.HatchGeometry.GetGradientFill();
      var hatchPlane = primary.HatchGeometry.Plane;

      gradient_enabled = true;
      // A gradient of type None is treated like having no gradient, so a new two-stop linear
      // gradient is seeded instead.
      if (src != null && src.GradientType != GradientType.None)
      {
        working = DuplicateGradient(src);
      }

      else
      {
        working = SeedGradient(primary, selected_hatches);
      }


      // Applied at once, so hatches that had no gradient show the seeded one as soon as the
      // command starts.
      ApplyGradientToHatches(doc, selected_hatches, working);
      doc.Views.Redraw();

      // display.ColorGradient holds the same instance as working, so grips that edit
      // display.ColorGradient change working directly and RebuildGradientDisplay picks up their
      // edits.
      var display = new GradientHatchDisplay
      {
        ColorGradient = working,
        HatchPlane = hatchPlane,
        Editing = true,
        Enabled = true,
        ShowColorStops = true,
      };

      // Remove mode and edit-color mode are mutually exclusive; grips read them through lambdas,
      // so each click sees the current value.
      bool remove_mode = false;
      bool edit_color_mode = false;
      GradientAnchorGrip grip_start = null;
      GradientAnchorGrip grip_end = null;
      var grip_stops = new List<GradientStopGrip>();


      void EnterRemoveMode()
      {
        remove_mode = true;
        edit_color_mode = false;
      }

      void EnterEditColorMode()
      {
        edit_color_mode = true;
        remove_mode = false;
      }


      // Pushes the working gradient onto every selected hatch and into the panel, or null when the
      // Solid fill style is active.
      void RebuildGradientDisplay()
      {
        ApplyGradientToHatches(doc, selected_hatches, gradient_enabled ? working : null);
        view_model?.SyncFromCommand(gradient_enabled ? working : null);
      }

      // Grips exist only for interior stops; a stop within 1e-6 of 0 or 1 is represented by an
      // anchor grip instead. Each call discards every stop grip and creates new ones.
      void RebuildStopGrips()
      {
        foreach (var g in grip_stops)
          doc.ViewUserInterface.Remove(g);
        grip_stops.Clear();

        var visible_stops = working.GetColorStops()
          .Where(s => s.Position > 1e-6 && s.Position < 0.999999)
          .ToArray();

        foreach (var stop in visible_stops)
        {
          var grip = new GradientStopGrip(
            doc, display, stop,
            () => remove_mode,
            () => edit_color_mode,
            onGradientEdited: () => RebuildGradientDisplay(),
            rebuildStopGrips: () => RebuildStopGrips());

          doc.ViewUserInterface.Add(grip);
          grip_stops.Add(grip);
        }
      }

      // Keeps the grips in step with working after an edit. It rebuilds only when the number of
      // interior stops differs from the number of grips, for example after a stop snaps to an end
      // or an Alt drag adds a copy; otherwise it moves each grip to the stop at the same sorted
      // index.
      void RefreshStopGripsDuringDrag()
      {
        if (!gradient_enabled)
          return;

        grip_start?.UpdateLocation();
        grip_end?.UpdateLocation();

        // Don't rebuild grips while any are being dragged.
        if (grip_stops.Any(sg => sg.IsDragging))
          return;

        var visible_stops = working.GetColorStops()
          .Where(s => s.Position > 1e-6 && s.Position < 0.999999)
          .OrderBy(s => s.Position)
          .ToArray();

        if (visible_stops.Length != grip_stops.Count)
        {
          RebuildStopGrips();
          return;
        }

        for (int i = 0; i < visible_stops.Length; i++)
          grip_stops[i].UpdateLocation(visible_stops[i]);
      }

      // Called while an anchor moves, so every stop grip stays constrained to the new gradient
      // line.
      void RefreshStopConstraints()
      {
        foreach (var g in grip_stops)
          g.RefreshConstraint();
      }

      // The anchor grips are created once; UpdateGripVisibility only adds them to the view or
      // removes them from it.
      grip_start = new GradientAnchorGrip(
        doc, display, isStart: true,
        getRemoveMode: () => remove_mode,
        getEditColorMode: () => edit_color_mode,
        onGradientEdited: RebuildGradientDisplay,
        refreshGrips: RefreshStopGripsDuringDrag,
        refreshStopConstraints: RefreshStopConstraints);

      grip_end = new GradientAnchorGrip(
        doc, display, isStart: false,
        getRemoveMode: () => remove_mode,
        getEditColorMode: () => edit_color_mode,
        onGradientEdited: RebuildGradientDisplay,
        refreshGrips: RefreshStopGripsDuringDrag,
        refreshStopConstraints: RefreshStopConstraints);

      // Tracks whether the anchors are in ViewUserInterface, so they are never added twice or
      // removed when absent.
      bool anchors_added = false;

      // Shows the anchors and stop grips while a gradient fill style is active and removes them
      // all for Solid; the conduit then draws nothing, because DrawOverlay returns early when
      // Editing and ShowColorStops are both false.
      void UpdateGripVisibility()
      {
        if (gradient_enabled)
        {
          if (!anchors_added)
          {
            doc.ViewUserInterface.Add(grip_start);
            doc.ViewUserInterface.Add(grip_end);
            anchors_added = true;
          }
          display.ShowColorStops = true;
          display.Editing        = true;
          RebuildStopGrips();
        }
        else
        {
          if (anchors_added)
          {
            doc.ViewUserInterface.Remove(grip_start);
            doc.ViewUserInterface.Remove(grip_end);
            anchors_added = false;
          }
          foreach (var g in grip_stops)
            doc.ViewUserInterface.Remove(g);
          grip_stops.Clear();

          display.ShowColorStops = false;
          display.Editing        = false;
        }
      }

      UpdateGripVisibility();
      doc.Views.Redraw();

      var get_opt = new GetOption();
      // With these two settings, pressing Enter returns GetResult.Nothing, which the loop treats
      // either as accept or as leaving remove or edit-color mode.
      get_opt.AcceptEnterWhenDone(true);
      get_opt.AcceptNothing(true);

      // repeat holds a positive magnitude and the sign of working.Repeat carries the reflected
      // flag. For example, a working.Repeat of -3 gives repeat 3 and reflected true, and a Repeat
      // of 0 becomes 1.
      double repeat = view_model != null
        ? view_model.Repeat
        : (working.Repeat == 0.0 ? 1.0 : Math.Abs(working.Repeat));

      bool reflected = working.Repeat < 0;

      // The order matters: the list index is the fill style index used by CurrentFillStyleIndex
      // and ApplyFillStyle.
      string[] fill_style_names =
      {
        Localization.LocalizeString("Solid",            2876),
        Localization.LocalizeString("LinearReflected",  2989),
        Localization.LocalizeString("LinearWrapped",    2998),
        Localization.LocalizeString("RadialReflected",  2999),
        Localization.LocalizeString("RadialWrapped",    3142)
      };

      bool done = false;
      bool accepted = false;

      // Panel events only record their values here; the values are applied in the Timeout branch
      // of the loop, not inside the event handlers. -1, null and false mean nothing is pending.
      Rhino.Display.ColorStop[] pending_panel_stops = null;
      bool pending_panel_is_dragging = false;
      int pending_fill_style = -1;
      double pending_repeat = -1.0;
      bool pending_reverse = false;
      bool pending_reset = false;

      // Kept so they can be unhooked when the command ends; the view model outlives the command.
      EventHandler<Tuple<Rhino.Display.ColorStop[], bool>> on_panel_stops = (_, args) =>
      {
        pending_panel_stops = args.Item1;
        pending_panel_is_dragging = args.Item2;
        doc.TimeoutActiveGet();   // wake the active get so the loop picks up the change
      };
      EventHandler<int> on_panel_fill_style = (_, idx) =>
      {
        pending_fill_style = idx;
        doc.TimeoutActiveGet();
      };
      EventHandler<double> on_panel_repeat = (_, r) =>
      {
        pending_repeat = r;
        doc.TimeoutActiveGet();
      };
      EventHandler on_panel_reverse = (_, __) =>
      {
        pending_reverse = true;
        doc.TimeoutActiveGet();
      };
      EventHandler on_panel_reset = (_, __) =>
      {
        pending_reset = true;
        doc.TimeoutActiveGet();
      };
      // Wire the properties panel to push changes into our inner loop
      if (view_model != null)
      {
        view_model.CommandIsRunning = true;
        view_model.PanelStopsChanged += on_panel_stops;
        view_model.PanelFillStyleChanged += on_panel_fill_style;
        view_model.PanelRepeatChanged += on_panel_repeat;
        view_model.PanelReverseGradient += on_panel_reverse;
        view_model.PanelResetGradientBoundary += on_panel_reset;
        view_model.SyncFromCommand(working);
        view_model.SyncOptionsFromCommand(CurrentFillStyleIndex(gradient_enabled, working), repeat, reflected);
      }

      while (!done)
      {
        // Options are rebuilt on every pass, because which options are available depends on the
        // mode and on whether a gradient is active.
        get_opt.ClearCommandOptions();

        // The lower bound of 1.0 keeps the typed repeat positive.
        double max_repeat = int.MaxValue;
        // Built fresh from repeat on each pass, so the option shows any value set by the panel or
        // by SetRepeatDistance.
        var repeat_opt = new OptionDouble(repeat, 1.0, max_repeat);

        // -1 marks an option that was not added in this pass, so the comparisons after Get() skip
        // it.
        int fill_style_idx     = -1;
        int add_stop_idx       = -1;
        int remove_stop_idx    = -1;
        int edit_color_idx     = -1;
        int set_repeat_idx     = -1;
        int repeat_opt_idx     = -1;

        // In remove or edit-color mode no options are offered; the user acts by clicking grips and
        // presses Enter to return to the normal prompt.
        if (remove_mode)
        {
          get_opt.SetCommandPrompt(
            Localization.LocalizeString("Click a stop to remove. Press Enter when done", 3157));
        }
        else if (edit_color_mode)
        {
          get_opt.SetCommandPrompt(
            Localization.LocalizeString("Click a stop to change its color. Press Enter when done", 3158));
        }
        else
        {
          get_opt.SetCommandPrompt(gradient_enabled
            ? Localization.LocalizeString("Edit gradient color stops", 3160)
            : Localization.LocalizeString("Edit hatch fill", 3161));

          int current_fill_style_index = CurrentFillStyleIndex(gradient_enabled, working);
          fill_style_idx = get_opt.AddOptionList(
            Localization.LocalizeString("FillStyle", 3271),
            fill_style_names,
            current_fill_style_index);

          if (gradient_enabled)
          {
            add_stop_idx    = get_opt.AddOption(Localization.LocalizeString("AddStop",           3283));
            remove_stop_idx = get_opt.AddOption(Localization.LocalizeString("RemoveStop",        3350));
            edit_color_idx  = get_opt.AddOption(Localization.LocalizeString("EditColor",         3351));
            set_repeat_idx  = get_opt.AddOption(Localization.LocalizeString("SetRepeatDistance", 3352));
            repeat_opt_idx  = get_opt.AddOptionDouble(Localization.LocalizeString("Repeat",      3353), ref repeat_opt);
          }
        }

        // Blocks until the user acts; grip callbacks and panel events run during this wait and end
        // it through TimeoutActiveGet.
        GetResult res = get_opt.Get();

        // TimeoutActiveGet fired — drain any pending panel changes and re-enter loop
        if (res == GetResult.Timeout)
        {
          if (pending_panel_stops != null)
          {
            working.SetColorStops(pending_panel_stops);
            pending_panel_stops = null;

            // While the panel reports a drag, only the overlay is redrawn and the hatches are left
            // alone; once the drag ends, the hatches and stop grips are rebuilt.
            if (pending_panel_is_dragging)
            {
              display.ColorGradient = working;
              doc.Views.Redraw();
            }
            else
            {
              RebuildGradientDisplay();
              RebuildStopGrips();
            }
          }

          // A fill style chosen in the panel goes through the same ApplyFillStyle path as the
          // command-line FillStyle option.
          if (pending_fill_style >= 0)
          {
            int idx_f = pending_fill_style;
            pending_fill_style = -1;
            ApplyFillStyle(idx_f, working, ref gradient_enabled, ref reflected, ref repeat,
              primary, selected_hatches);
            RebuildGradientDisplay();
            UpdateGripVisibility();
            doc.Views.Redraw();
          }

          // A repeat set in the panel keeps the current reflected sign: a repeat of 2 while
          // reflected is stored as -2.
          if (pending_repeat >= 0.0)
          {
            repeat = pending_repeat;
            pending_repeat = -1.0;
            working.Repeat = reflected ? -repeat : repeat;
            RebuildGradientDisplay();
          }

          // Reverses the colors but keeps the positions: stops (red 0, green 0.3, blue 1) become
          // (blue 0, green 0.3, red 1).
          if (pending_reverse)
          {
            pending_reverse = false;
            var stops = working.GetColorStops().ToList();
            var colors = stops.Select(s => s.Color).ToList();
            colors.Reverse();
            var reversed = stops.Select((s, i) => new Rhino.Display.ColorStop(colors[i], s.Position)).ToArray();
            working.SetColorStops(reversed);
            RebuildGradientDisplay();
            RebuildStopGrips();
          }

          // Resets the gradient line to run from the center of the combined bounding box of all
          // selected hatches to its max corner, the same line that SeedGradient produces.
          if (pending_reset)
          {
            pending_reset = false;
            var bb = BoundingBox.Unset;
            foreach (var h in selected_hatches)
              bb.Union(h.HatchGeometry.GetBoundingBox(true));
            working.StartPoint = bb.Center;
            working.EndPoint = bb.Max;
            display.ColorGradient = working;
            RebuildGradientDisplay();
            RefreshStopGripsDuringDrag();
          }

          // Runs after every drained change, so the grips follow working, including changes that
          // came from a grip's own TimeoutActiveGet.
          RefreshStopGripsDuringDrag();
          doc.Views.Redraw();
          continue;
        }

        if (res == GetResult.Option)
        {
          int opt_idx = get_opt.OptionIndex();

          if (opt_idx == fill_style_idx)
          {
            // CurrentListOptionIndex is the chosen entry of fill_style_names, which is the index
            // ApplyFillStyle expects.
            ApplyFillStyle(get_opt.Option().CurrentListOptionIndex, working, ref gradient_enabled, ref reflected, ref repeat,
              primary, selected_hatches);
            RebuildGradientDisplay();
            UpdateGripVisibility();
            RefreshStopGripsDuringDrag();
            doc.Views.Redraw();

            view_model?.SyncFromCommand(gradient_enabled ? working : null);
          }
          else if (opt_idx == add_stop_idx)
          {
            // Opens a color dialog first; if the dialog is cancelled the stops stay unchanged, and
            // the hatches are reapplied with the same gradient.
            AddColorStop(doc, display, working);
            RebuildGradientDisplay();
            RefreshStopGripsDuringDrag();
          }
          else if (opt_idx == remove_stop_idx)
          {
            // continue skips the mode reset at the end of this branch, so the mode lasts into the
            // next prompt.
            EnterRemoveMode();
            continue;
          }
          else if (opt_idx == edit_color_idx)
          {
            EnterEditColorMode();
            continue;
          }
          else if (opt_idx == set_repeat_idx)
          {
            // Changes repeat only after a valid two-point pick; otherwise repeat and the gradient
            // keep their values.
            if (SetRepeatDistance(doc, display, working, out double new_repeat))
            {
              repeat = new_repeat;
              working.Repeat = reflected ? -repeat : repeat;
              RebuildGradientDisplay();
              RefreshStopGripsDuringDrag();
              view_model?.SyncOptionsFromCommand(CurrentFillStyleIndex(gradient_enabled, working), repeat, reflected);
            }
          }
          else if (opt_idx == repeat_opt_idx)
          {
            // The typed value is at least 1.0 because of the OptionDouble bounds, and the current
            // reflected sign is applied to it.
            repeat = repeat_opt.CurrentValue;
            working.Repeat = reflected ? -repeat : repeat;
            RebuildGradientDisplay();
            view_model?.SyncOptionsFromCommand(CurrentFillStyleIndex(gradient_enabled, working), repeat, reflected);
          }

          // Return to edit mode after any normal option
          remove_mode = false;
          edit_color_mode = false;
        }
        else if (res == GetResult.Nothing || res == GetResult.ExitRhino)
        {
          // Enter in remove or edit-color mode only leaves that mode; Enter at the normal prompt
          // accepts. ExitRhino is handled the same way.
          if (remove_mode || edit_color_mode)
          {
            remove_mode = false;
            edit_color_mode = false;
            continue;
          }
          accepted = true;
          done = true;
        }
        else
        {
          // Any other result, such as a cancel, ends the loop without accepting, so the original
          // gradients are restored below.
          done = true;
        }
      }

      // Clean up all grips
      foreach (var g in grip_stops)
        doc.ViewUserInterface.Remove(g);

      grip_stops.Clear();

      if (anchors_added)
      {
        doc.ViewUserInterface.Remove(grip_start);
        doc.ViewUserInterface.Remove(grip_end);
        anchors_added = false;
      }

      // Disables and disposes the conduit, so the gradient line is no longer drawn once the
      // command ends.
      display.Editing = false;
      display.Enabled = false;
      display.Dispose();
      // The unsubscriptions pair with the subscriptions made before the loop, and CommandIsRunning
      // is cleared so the panel stops routing its changes to this command.
      if (view_model != null)
      {
        view_model.CommandIsRunning = false;
        view_model.PanelStopsChanged -= on_panel_stops;
        view_model.PanelFillStyleChanged -= on_panel_fill_style;
        view_model.PanelRepeatChanged -= on_panel_repeat;
        view_model.PanelReverseGradient -= on_panel_reverse;
        view_model.PanelResetGradientBoundary -= on_panel_reset;
      }

      if (!accepted)
      {
        // Restore original gradients
        foreach (var (id, original_gradient) in original_hatch_data)
        {
          var h = doc.Objects.FindId(id) as HatchObject;
          if (h != null)
          {
            var new_hatch = h.HatchGeometry.Duplicate() as Hatch;
            if (new_hatch != null)
            {
              new_hatch.SetGradientFill(original_gradient);
              var obj_ref = new ObjRef(doc, h.Id);
              obj_ref.Object()?.SetCopyHistoryOnReplace(true);
              doc.Objects.Replace(obj_ref, new_hatch);
              obj_ref.Object()?.SetCopyHistoryOnReplace(false);
            }
          }
        }
        doc.Views.Redraw();
        return Result.Cancel;
      }

      // Accept: replace hatches that have a hatch history parent and whose gradient changed
      foreach (var (id, original_gradient) in original_hatch_data)
      {
        var obj = doc.Objects.FindId(id) as HatchObject;
        // Only hatches that have a hatch as history parent and whose gradient differs from the
        // snapshot are replaced once more, here with a plain Replace and no copy-history flag. A
        // null obj makes HasHatchHistoryParent return false, so obj.HatchGeometry is never read
        // for it.
        if (HasHatchHistoryParent(doc, obj) && !GradientsMatch(original_gradient, obj.HatchGeometry.GetGradientFill()))
        {
          var new_hatch = obj.HatchGeometry.Duplicate() as Hatch;
          if (new_hatch != null)
            doc.Objects.Replace(new ObjRef(doc, id), new_hatch);
        }
      }

      // Gradient already applied during the session
      doc.Views.Redraw();
      return Result.Success;
    }

    // Returns true if any of the object's history parents is a hatch.
    static bool HasHatchHistoryParent(RhinoDoc doc, RhinoObject obj)
    {
      // A null object returns false, which lets the accept loop call this before touching
      // HatchGeometry.
      if (obj == null)
        return false;
      return obj.HistoryParents().Any(id => doc.Objects.FindId(id) is HatchObject);
    }

    /// <summary>
    /// Two nulls count as a match and one null as a difference. Repeat is compared exactly, sign
    /// included, and the points within ZeroTolerance. Stops are compared after sorting by position,
    /// with positions within 1e-6 and colors as ARGB, so a change of alpha alone counts as a
    /// difference.
    /// </summary>
    static bool GradientsMatch(ColorGradient a, ColorGradient b)
    {
      if (a == null || b == null) return a == null && b == null;
      if (a.GradientType != b.GradientType) return false;
      if (a.Repeat != b.Repeat) return false;
      if (!a.StartPoint.EpsilonEquals(b.StartPoint, RhinoMath.ZeroTolerance)) return false;
      if (!a.EndPoint.EpsilonEquals(b.EndPoint, RhinoMath.ZeroTolerance)) return false;

      var stopsA = a.GetColorStops().OrderBy(s => s.Position).ToArray();
      var stopsB = b.GetColorStops().OrderBy(s => s.Position).ToArray();
      if (stopsA.Length != stopsB.Length) return false;
      for (int i = 0; i < stopsA.Length; i++)
      {
        if (Math.Abs(stopsA[i].Position - stopsB[i].Position) > 1e-6) return false;
        if (stopsA[i].Color.ToArgb() != stopsB[i].Color.ToArgb()) return false;
      }
      return true;
    }

    /// <summary>
    /// The returned index follows the order of fill_style_names and the cases in ApplyFillStyle. A
    /// negative (reflected) Repeat selects the odd index and a non-negative one the even index.
    /// Index 0 means no gradient.
    /// </summary>
    static int CurrentFillStyleIndex(bool gradientEnabled, ColorGradient g)
    {
      if (!gradientEnabled || g == null) return 0;
      // Example: Linear with Repeat 2 gives 2 (LinearWrapped), Linear with Repeat -2 gives 1
      // (LinearReflected), and Radial with Repeat 0 gives 4.
      bool isForward = g.Repeat >= 0.0;
      switch (g.GradientType)
      {
        case GradientType.Linear: return isForward ? 2 : 1;
        case GradientType.Radial: return isForward ? 4 : 3;
        default: return 0;
      }
    }

    /// <summary>
    /// Index 0 only clears gradientEnabled and leaves working untouched, so switching back to a
    /// gradient style brings back its last stops and points. Indices 1 to 4 set the type and the
    /// reflected flag; an index outside 0 to 4 changes neither but still normalizes repeat.
    /// </summary>
    static void ApplyFillStyle(int idx, ColorGradient working, ref bool gradientEnabled, ref bool reflected, ref double repeat, HatchObject primary, HatchObject[] all)
    {
      switch (idx)
      {
        case 0: gradientEnabled = false; return;
        case 1: gradientEnabled = true; working.GradientType = GradientType.Linear; reflected = true; break;
        case 2: gradientEnabled = true; working.GradientType = GradientType.Linear; reflected = false; break;
        case 3: gradientEnabled = true; working.GradientType = GradientType.Radial; reflected = true; break;
        case 4: gradientEnabled = true; working.GradientType = GradientType.Radial; reflected = false; break;
      }
      // Example: choosing RadialReflected while repeat is 0 sets repeat to 1 and working.Repeat to
      // -1.
      if (repeat <= 0.0)
        repeat = 1.0;
      working.Repeat = reflected ? -repeat : repeat;
      // An empty stop list takes both the stops and the line from a fresh seed; an invalid or
      // zero-length line takes only the seed's line and keeps the existing stops.
      if (working.GetColorStops() == null || working.GetColorStops().Length == 0)
      {
        var seed = SeedGradient(primary, all);
        working.StartPoint = seed.StartPoint;
        working.EndPoint = seed.EndPoint;
        working.SetColorStops(seed.GetColorStops());
      }
      else if (!working.StartPoint.IsValid || !working.EndPoint.IsValid ||
               working.StartPoint.DistanceTo(working.EndPoint) < RhinoMath.ZeroTolerance)
      {
        var seed = SeedGradient(primary, all);
        working.StartPoint = seed.StartPoint;
        working.EndPoint = seed.EndPoint;
      }
    }

    /// <summary>
    /// Builds a new gradient from the stops, type, points and repeat of src; null in gives null
    /// out, which the snapshot relies on for hatches without a gradient.
    /// </summary>
    static ColorGradient DuplicateGradient(ColorGradient src)
    {
      if (src == null) return null;
      var dup = new ColorGradient();
      dup.SetColorStops(src.GetColorStops());
      dup.GradientType = src.GradientType;
      dup.StartPoint = src.StartPoint;
      dup.EndPoint = src.EndPoint;
      dup.Repeat = src.Repeat;
      return dup;
    }

    /// <summary>
    /// Seeds a two-stop linear gradient with Repeat 1, running from the center of the union
    /// bounding box of all hatches to its max corner, or from Origin to (1,1,0) when no box is
    /// valid. The first color is the draw color of the primary hatch, or black when it has no
    /// document; the second is white, or black when the first is already white.
    /// </summary>
    static ColorGradient SeedGradient(HatchObject primary, HatchObject[] all)
    {
      var bb = BoundingBox.Unset;
      foreach (var h in all)
        bb.Union(h.HatchGeometry.GetBoundingBox(true));
      if (!bb.IsValid)
        bb.Union(primary.HatchGeometry.GetBoundingBox(true));

      var start = bb.IsValid ? bb.Center : Point3d.Origin;
      var end = bb.IsValid ? bb.Max : new Point3d(1, 1, 0);
      var primaryColor = primary.Document != null
        ? primary.Attributes.DrawColor(primary.Document)
        : Color.Black;
      var secondaryColor = Color.White;
      if (primaryColor.ToArgb() == secondaryColor.ToArgb())
        secondaryColor = Color.Black;

      var g = new ColorGradient();
      g.SetColorStops(new[]
      {
        new ColorStop(primaryColor, 0.0),
        new ColorStop(secondaryColor, 1.0)
      });
      g.GradientType = GradientType.Linear;
      g.StartPoint = start;
      g.EndPoint = end;
      g.Repeat = 1.0;
      return g;
    }

    /// <summary>
    /// Apply gradient to ALL selected hatches.
    /// Replaces each hatch while keeping its history.
    /// </summary>
    static void ApplyGradientToHatches(RhinoDoc doc, HatchObject[] hatches, ColorGradient gradient)
    {
      foreach (var orig in hatches)
      {
        // Each hatch is looked up again by id, so the current document object is used after
        // earlier replacements; ids that are no longer found are skipped.
        var obj = doc.Objects.FindId(orig.Id) as HatchObject;
        if (obj?.HatchGeometry == null) continue;
        var newHatch = obj.HatchGeometry.Duplicate() as Hatch;
        if (newHatch == null) continue;
        // Each hatch receives its own copy made by DuplicateGradient; a null gradient yields null.
        newHatch.SetGradientFill(DuplicateGradient(gradient));
        var objRef = new ObjRef(doc, obj.Id);
        // The copy-history flag is set only around the Replace call, so history is kept for this
        // replacement and then switched off again.
        objRef.Object()?.SetCopyHistoryOnReplace(true);
        doc.Objects.Replace(objRef, newHatch);
        objRef.Object()?.SetCopyHistoryOnReplace(false);
      }
      doc.Views.Redraw();
    }

    static void AddColorStop(RhinoDoc doc, GradientHatchDisplay display, ColorGradient working)
    {
      // The dialog opens on blue; cancelling it leaves the gradient untouched. The new stop goes
      // to the middle of the widest gap, and the list is re-sorted by position.
      var color4f = new Color4f(Color.Blue);
      if (!Dialogs.ShowColorDialog(ref color4f, true))
        return;

      double pos = FindLargestGapMidpoint(working);
      var stops = working.GetColorStops().ToList();
      stops.Add(new ColorStop(color4f.AsSystemColor(), pos));
      working.SetColorStops(stops.OrderBy(s => s.Position).ToArray());
      display.ColorGradient = working;
    }

    /// <summary>
    /// Example: stops at 0, 0.2 and 1 have gaps of 0.2 and 0.8, so the result is 0.6. Because the
    /// comparison is strict, a tie keeps the first gap. Fewer than two stops give 0.5, and the
    /// result is clamped to 0.001..0.999 so the stop stays interior.
    /// </summary>
    static double FindLargestGapMidpoint(ColorGradient gradient)
    {
      if (gradient == null) return 0.5;
      var sorted = gradient.GetColorStops().OrderBy(s => s.Position).ToArray();
      if (sorted.Length < 2) return 0.5;

      double maxGap = 0.0;
      double best = 0.5;
      for (int i = 0; i < sorted.Length - 1; i++)
      {
        double gap = sorted[i + 1].Position - sorted[i].Position;
        if (gap > maxGap)
        {
          maxGap = gap;
          best = (sorted[i].Position + sorted[i + 1].Position) / 2.0;
        }
      }
      return Math.Max(0.001, Math.Min(0.999, best));
    }

    /// <summary>
    /// The new repeat is the gradient line length divided by the picked distance: a line of length
    /// 10 with points 2.5 apart gives 4, and points 20 apart give 0.5. Returns false, with
    /// newRepeat left at the current magnitude, when the line has no length, either pick is
    /// cancelled or the two points coincide.
    /// </summary>
    static bool SetRepeatDistance(RhinoDoc doc, GradientHatchDisplay display, ColorGradient working, out double newRepeat)
    {
      newRepeat = Math.Abs(working.Repeat);

      var gradLine = new Line(working.StartPoint, working.EndPoint);
      double gradLen = gradLine.Length;
      if (gradLen <= RhinoMath.ZeroTolerance)
        return false;

      var get1 = new GetPoint();
      get1.SetCommandPrompt(Localization.LocalizeString("First distance point", 3354));
      get1.PermitObjectSnap(true);
      if (get1.Get() != GetResult.Point)
        return false;

      var get2 = new GetPoint();
      get2.SetCommandPrompt(Localization.LocalizeString("Second distance point", 3355));
      // The second pick rubber-bands a line from the first point, so the user sees the distance
      // being measured.
      get2.SetBasePoint(get1.Point(), true);
      get2.DrawLineFromPoint(get1.Point(), true);
      get2.PermitObjectSnap(true);
      if (get2.Get() != GetResult.Point)
        return false;

      double userDist = get1.Point().DistanceTo(get2.Point());
      if (userDist <= RhinoMath.ZeroTolerance)
        return false;

      newRepeat = gradLen / userDist;
      return true;
    }

    

    // Grip for the start or end point of the gradient line.
    private sealed class GradientAnchorGrip : GripUserInterfaceObject
    {
      private readonly RhinoDoc                  m_doc;
      private readonly GradientHatchDisplay      m_display;
      private readonly bool                      m_is_start;
      private readonly Func<bool>                m_get_remove_mode;
      private readonly Func<bool>                m_get_edit_color_mode;
      private readonly Action                    m_on_gradient_edited;
      private readonly Action                    m_refresh_grips;
      private readonly Action                    m_refresh_stop_constraints;

      /// <summary>
      /// Drag state: m_dragging freezes UpdateLocation, the ctrl and alt flags are fixed at the
      /// first drag event, m_ctrl_line is the gradient line captured at that moment, and
      /// m_alt_copy_pos stays NaN until an Alt drag has inserted its copy.
      /// </summary>
      private bool  m_dragging;
      private bool  m_mouse_over;
      private bool  m_ctrl_drag;
      private bool  m_alt_drag;
      private Line  m_ctrl_line;
      private Color m_ctrl_stop_color;
      private double m_alt_copy_pos = double.NaN;

      public GradientAnchorGrip(
        RhinoDoc doc,
        GradientHatchDisplay display,
        bool isStart,
        Func<bool> getRemoveMode,
        Func<bool> getEditColorMode,
        Action onGradientEdited,
        Action refreshGrips,
        Action refreshStopConstraints)
        : base(Point3d.Origin)
      {
        m_doc = doc;
        m_display = display;
        m_is_start = isStart;
        m_get_remove_mode = getRemoveMode;
        m_get_edit_color_mode = getEditColorMode;
        m_on_gradient_edited = onGradientEdited;
        m_refresh_grips = refreshGrips;
        m_refresh_stop_constraints = refreshStopConstraints;

        GripRadius = 4f;
        // Moves the grip from the origin given to the base constructor to its gradient end, and
        // sets its shape and colors.
        UpdateLocation();
      }

      /// <summary>
      /// Skipped while dragging, so refreshes caused by the drag do not pull the grip back. A
      /// colored end means a stop lies at or beyond 0 for the start, or at or beyond 1 for the end;
      /// such a grip is a circle filled with that stop's color, otherwise it is a cross.
      /// </summary>
      public void UpdateLocation()
      {
        if (m_dragging || m_display?.ColorGradient == null)
          return;

        GripLocation = m_is_start
          ? m_display.ColorGradient.StartPoint
          : m_display.ColorGradient.EndPoint;

        var stops = m_display.ColorGradient.GetColorStops();
        bool coloredEnd = m_is_start
          ? (stops.Length > 0 && stops.First().Position <= 0.0)
          : (stops.Length > 0 && stops.Last().Position >= 1.0);

        if (coloredEnd)
        {
          var anchorStop = m_is_start ? stops.First() : stops.Last();
          GripColor = ApplicationSettings.AppearanceSettings.TrackingColor;
          GripFillColor = Color.FromArgb(255, anchorStop.Color.R, anchorStop.Color.G, anchorStop.Color.B);
          GripShape = GripUserInterfaceObjectShape.Circle;
        }
        else
        {
          GripColor = ApplicationSettings.AppearanceSettings.LockedObjectColor;
          GripFillColor = ApplicationSettings.AppearanceSettings.TrackingColor;
          GripShape = GripUserInterfaceObjectShape.Cross;
        }
      }

      /// <summary>
      /// Three drag modes are chosen at the first drag event from the modifier keys: Control or
      /// Application slides the end stop along the line, Alt without Control drags out a copy of
      /// the end stop, and no modifier moves the gradient end point itself.
      /// </summary>
      protected override void OnDrag(Point3d newLocation, MouseState mouse)
      {
        if (!m_dragging)
        {
          m_dragging = true;
          bool ctrl = (Keyboard.Modifiers & (Keys.Control | Keys.Application)) != 0;
          bool alt = !ctrl && (Keyboard.Modifiers & Keys.Alt) != 0;
          m_ctrl_drag = ctrl;
          m_alt_drag = alt;
          if (ctrl || alt)
          {
            // Both modifier modes lock the grip to the gradient line as it was when the drag
            // began.
            m_ctrl_line = new Line(m_display.ColorGradient.StartPoint, m_display.ColorGradient.EndPoint);
            Constrain(new LineCurve(m_ctrl_line));
          }
          if (ctrl)
          {
            // The color of the end stop is remembered and used on later drag events to find the
            // stop being slid.
            var stops = m_display.ColorGradient.GetColorStops();
            m_ctrl_stop_color = m_is_start && stops.Length > 0 ? stops.First().Color
                              : stops.Length > 0               ? stops.Last().Color
                              : Color.Black;
          }
        }

        if (m_ctrl_drag)
        {
          if (!m_ctrl_line.IsValid)
          {
            base.OnDrag(newLocation, mouse);
            return;
          }

          // Within 20 screen pixels of its own end the stop snaps back to exactly 0 or 1, and the
          // grip shows a cross; elsewhere the position is clamped to 0.001..0.999. Example: a
          // cursor at parameter 1.2 that is far from the end gives 0.999.
          double newPos = m_ctrl_line.ClosestParameter(newLocation);
          bool snaped = false;
          var view = mouse.View;
          if (view != null)
          {
            var xf = view.ActiveViewport.GetTransform(CoordinateSystem.World, CoordinateSystem.Screen);
            var anchorWorld = m_is_start ? m_ctrl_line.From : m_ctrl_line.To;
            var anchorScreen = new Point2d(xf * anchorWorld);
            var cursorScreen = new Point2d(xf * newLocation);
            if (anchorScreen.DistanceTo(cursorScreen) <= 20)
              snaped = true;
          }
          newPos = snaped
            ? (m_is_start ? 0.0 : 1.0)
            : Math.Max(0.001, Math.Min(0.999, newPos));

          // Of all stops with the remembered color, the one nearest the new position moves; if no
          // stop has that color, the first or last stop is used.
          var stops = m_display.ColorGradient.GetColorStops().ToList();
          int bestIdx = -1;
          for (int i = 0; i < stops.Count; i++)
          {
            if (stops[i].Color == m_ctrl_stop_color)
            {
              if (bestIdx < 0 || Math.Abs(stops[i].Position - newPos) < Math.Abs(stops[bestIdx].Position - newPos))
                bestIdx = i;
            }
          }
          if (bestIdx < 0)
            bestIdx = m_is_start ? 0 : stops.Count - 1;

          stops[bestIdx] = new ColorStop(stops[bestIdx].Color, newPos);
          m_display.ColorGradient.SetColorStops(stops.OrderBy(s => s.Position).ToArray());

          GripLocation = m_ctrl_line.PointAt(newPos);
          GripShape = snaped ? GripUserInterfaceObjectShape.Cross : GripUserInterfaceObjectShape.Circle;

          m_on_gradient_edited();
          m_doc.TimeoutActiveGet();

          base.OnDrag(GripLocation, mouse);
          return;
        }

        if (m_alt_drag)
        {
          if (!m_ctrl_line.IsValid)
          {
            base.OnDrag(newLocation, mouse);
            return;
          }

          double newPos = m_ctrl_line.ClosestParameter(newLocation);
          newPos = Math.Max(0.001, Math.Min(0.999, newPos));
          var stops2 = m_display.ColorGradient.GetColorStops().ToList();
          // The first Alt event inserts a stop with the end color at newPos; later events find
          // that stop by its last position, within 1e-6, and move it.
          if (double.IsNaN(m_alt_copy_pos))
          {
            var anchorStop = m_is_start ? stops2.First() : stops2.Last();
            stops2.Add(new ColorStop(anchorStop.Color, newPos));
            m_alt_copy_pos = newPos;
          }
          else
          {
            for (int i = 0; i < stops2.Count; i++)
            {
              if (Math.Abs(stops2[i].Position - m_alt_copy_pos) < 1e-6)
              {
                stops2[i] = new ColorStop(stops2[i].Color, newPos);
                m_alt_copy_pos = newPos;
                break;
              }
            }
          }
          m_display.ColorGradient.SetColorStops(stops2.OrderBy(s => s.Position).ToArray());

          GripLocation = m_ctrl_line.PointAt(newPos);
          GripShape = GripUserInterfaceObjectShape.Circle;

          m_on_gradient_edited();
          m_doc.TimeoutActiveGet();

          base.OnDrag(GripLocation, mouse);
          return;
        }

        // Plain drag: the end point follows the cursor, stop grips are constrained to the new
        // line, and the hatches are updated on every move.
        GripLocation = newLocation;
        if (m_is_start)
          m_display.ColorGradient.StartPoint = newLocation;
        else
          m_display.ColorGradient.EndPoint = newLocation;

        m_refresh_stop_constraints();
        m_on_gradient_edited();
        m_doc.TimeoutActiveGet();
        base.OnDrag(newLocation, mouse);
      }

      protected override void OnMouseUp(MouseState mouse)
      {
        // Clears all drag state and the constraint. Modifier drags change the stop list, so the
        // stop grips are refreshed, and UpdateLocation can move the grip again now that m_dragging
        // is false.
        bool wasCtrl = m_ctrl_drag;
        bool wasAlt = m_alt_drag;
        m_ctrl_drag = false;
        m_alt_drag = false;
        m_alt_copy_pos = double.NaN;
        m_dragging = false;
        Constrain(null);
        GripShape = GripUserInterfaceObjectShape.Circle;
        if (wasCtrl || wasAlt)
          m_refresh_grips();
        UpdateLocation();
        m_doc.Views.Redraw();
        base.OnMouseUp(mouse);
      }

      protected override void OnMouseDown(MouseState mouse)
      {
        // In edit-color mode the click is consumed: a colored end gets a color dialog, an end
        // without a stop gets nothing, and the get loop is woken in either case.
        if (m_get_edit_color_mode())
        {
          var stops = m_display.ColorGradient.GetColorStops();

          bool coloredEnd = m_is_start
            ? (stops.Length > 0 && stops.First().Position <= 0.0)
            : (stops.Length > 0 && stops.Last().Position >= 1.0);

          if (coloredEnd)
          {
            var existingColor = m_is_start ? stops.First().Color : stops.Last().Color;
            var color4f = new Color4f(existingColor);
            if (Dialogs.ShowColorDialog(ref color4f, true))
            {
              var newStops = stops.ToList();
              int idx = m_is_start ? 0 : newStops.Count - 1;
              newStops[idx] = new ColorStop(color4f.AsSystemColor(), newStops[idx].Position);
              m_display.ColorGradient.SetColorStops(newStops.ToArray());
              m_on_gradient_edited();
              UpdateLocation();
            }
          }
          m_doc.TimeoutActiveGet();
          return;
        }

        base.OnMouseDown(mouse);
      }

      protected override void OnMouseClick(MouseState mouse)
      {
        // Remove mode makes no change to anchors, so the click is only passed on; otherwise
        // Shift-click opens the color dialog.
        if (m_get_remove_mode())
        {
          base.OnMouseClick(mouse);
          return;
        }

        bool shift = (Keyboard.Modifiers & Keys.Shift) != 0;
        if (shift)
          OpenColorDialogForAnchor();

        base.OnMouseClick(mouse);
      }

      protected override void OnMouseDoubleClick(MouseState mouse)
      {
        if (m_get_remove_mode())
        {
          base.OnMouseDoubleClick(mouse);
          return;
        }

        OpenColorDialogForAnchor();
        base.OnMouseDoubleClick(mouse);
      }

      private void OpenColorDialogForAnchor()
      {
        // A colored end has its stop recolored. An end without a stop opens the dialog on white
        // and gets a new stop at 0 or 1, which turns its grip into a filled circle. The stop grips
        // are refreshed afterwards.
        var stops = m_display.ColorGradient.GetColorStops();
        bool coloredEnd = m_is_start
          ? (stops.Length > 0 && stops.First().Position <= 0.0)
          : (stops.Length > 0 && stops.Last().Position >= 1.0);

        Color existingColor = coloredEnd
          ? (m_is_start ? stops.First().Color : stops.Last().Color)
          : Color.White;

        var color4f = new Color4f(existingColor);
        if (!Dialogs.ShowColorDialog(ref color4f, true))
          return;

        var newStops = stops.ToList();
        if (coloredEnd)
        {
          int idx = m_is_start ? 0 : newStops.Count - 1;
          newStops[idx] = new ColorStop(color4f.AsSystemColor(), newStops[idx].Position);
        }
        else
        {
          double anchorPos = m_is_start ? 0.0 : 1.0;
          newStops.Add(new ColorStop(color4f.AsSystemColor(), anchorPos));
          newStops = newStops.OrderBy(s => s.Position).ToList();
        }
        m_display.ColorGradient.SetColorStops(newStops.ToArray());
        m_on_gradient_edited();
        m_refresh_grips();
        m_doc.TimeoutActiveGet();
      }

      protected override bool IsMouseOver(MouseState mouse)
      {
        // Redraws only when the hover state flips, not on every mouse move.
        bool over = base.IsMouseOver(mouse);
        if (over != m_mouse_over)
        {
          m_mouse_over = over;
          m_doc.Views.Redraw();
        }
        return over;
      }

      protected override void OnDraw(DrawEventArgs args)
      {
        // Anchor grips are always drawn, unlike stop grips, which draw only while hovered or
        // dragged.
        base.OnDraw(args);
      }
    }

    // Grip for an interior color stop; drag it to reposition the stop along the gradient line.
    private sealed class GradientStopGrip : GripUserInterfaceObject
    {
      private readonly RhinoDoc                  m_doc;
      private readonly GradientHatchDisplay      m_display;
      private readonly Func<bool>                m_get_remove_mode;
      private readonly Func<bool>                m_get_edit_color_mode;
      private readonly Action                    m_on_gradient_edited;
      private readonly Action                    m_rebuild_stop_grips;

      /// <summary>
      /// m_stop is a copy of the grip's stop; the grip finds its entry in the gradient by matching
      /// the position within 1e-6, so m_stop is replaced whenever that entry changes.
      /// </summary>
      private ColorStop m_stop;
      private bool     m_dragging;
      private bool     m_alt_drag;

      public bool IsDragging => m_dragging;
      private Line     m_line;
      private bool     m_mouse_over;

      public GradientStopGrip(
        RhinoDoc doc,
        GradientHatchDisplay display,
        ColorStop stop,
        Func<bool> getRemoveMode,
        Func<bool> getEditColorMode,
        Action onGradientEdited,
        Action rebuildStopGrips)
        : base(Point3d.Origin)
      {
        m_doc = doc;
        m_display = display;
        m_stop = stop;
        m_get_remove_mode = getRemoveMode;
        m_get_edit_color_mode = getEditColorMode;
        m_on_gradient_edited = onGradientEdited;
        m_rebuild_stop_grips = rebuildStopGrips;

        // The fill is the stop color at full alpha; the location is the stop's parameter on the
        // current gradient line, or Origin if the line is invalid.
        GripColor = ApplicationSettings.AppearanceSettings.TrackingColor;
        GripFillColor = Color.FromArgb(255, stop.Color.R, stop.Color.G, stop.Color.B);
        GripRadius = 4f;
        GripShape = GripUserInterfaceObjectShape.Circle;

        RefreshConstraint();
        GripLocation = m_line.IsValid
          ? m_line.PointAt(stop.Position)
          : Point3d.Origin;
      }

      /// <summary>
      /// Rebuilds the line from the current end points; when the line is invalid, for example when
      /// the ends coincide, the previous constraint stays in place.
      /// </summary>
      public void RefreshConstraint()
      {
        m_line = new Line(m_display.ColorGradient.StartPoint, m_display.ColorGradient.EndPoint);
        if (m_line.IsValid)
          Constrain(m_line);
      }

      public void UpdateLocation(ColorStop stop)
      {
        // Ignored while dragging, so the grip keeps following the cursor rather than the refreshed
        // stop.
        if (m_dragging)
          return;
        m_stop = stop;
        var newColor = Color.FromArgb(255, stop.Color.R, stop.Color.G, stop.Color.B);
        if (GripFillColor != newColor)
          GripFillColor = newColor;
        RefreshConstraint();
        GripLocation = m_line.IsValid
          ? m_line.PointAt(stop.Position)
          : Point3d.Origin;
      }

      protected override void OnMouseDown(MouseState mouse)
      {
        // Remove mode deletes every stop within 1e-6 of this stop's position, then rebuilds all
        // stop grips, which takes this grip out of the view.
        if (m_get_remove_mode())
        {
          var stops = m_display.ColorGradient.GetColorStops().ToList();
          stops.RemoveAll(s => Math.Abs(s.Position - m_stop.Position) < 1e-6);
          m_display.ColorGradient.SetColorStops(stops.ToArray());
          m_on_gradient_edited();
          m_rebuild_stop_grips();
          m_doc.TimeoutActiveGet();
          return;
        }

        // Edit-color mode consumes the click; a cancelled dialog changes nothing but still wakes
        // the get loop.
        if (m_get_edit_color_mode())
        {
          var color4f = new Color4f(m_stop.Color);
          if (Dialogs.ShowColorDialog(ref color4f, true))
          {
            var newColor = color4f.AsSystemColor();
            var stops = m_display.ColorGradient.GetColorStops().ToList();
            for (int i = 0; i < stops.Count; i++)
            {
              if (Math.Abs(stops[i].Position - m_stop.Position) < 1e-6)
              {
                stops[i] = new ColorStop(newColor, stops[i].Position);
                m_stop = stops[i];
                break;
              }
            }
            m_display.ColorGradient.SetColorStops(stops.ToArray());
            GripFillColor = Color.FromArgb(255, newColor.R, newColor.G, newColor.B);
            m_on_gradient_edited();
          }
          m_doc.TimeoutActiveGet();
          return;
        }

        base.OnMouseDown(mouse);
      }

      protected override void OnDrag(Point3d newLocation, MouseState mouse)
      {
        if (!m_dragging)
        {
          m_dragging = true;
          RefreshConstraint();

          // Alt at the first drag event inserts a copy 0.001 past this stop, capped at 0.999, and
          // rebinds this grip to the copy, so the copy moves and the original stop stays where it
          // was.
          bool alt = (Keyboard.Modifiers & Keys.Alt) != 0;
          if (alt && !m_alt_drag)
          {
            m_alt_drag = true;
            // New stop starts at the same colour/position as the source,
            // nudged fractionally so it is immediately visible and draggable.
            double copyPos = Math.Min(0.999, m_stop.Position + 0.001);
            var newStopCopy = new ColorStop(m_stop.Color, copyPos);
            var copyStops = m_display.ColorGradient.GetColorStops().ToList();
            copyStops.Add(newStopCopy);
            m_display.ColorGradient.SetColorStops(
              copyStops.OrderBy(s => s.Position).ToArray());
            m_stop = newStopCopy;
            // The existing grip remains rebound to m_stop for the rest of this drag.
          }
        }

        // Parameter under the cursor position, projected onto our constrained line
        double newPos = m_line.IsValid
          ? m_line.ClosestParameter(newLocation)
          : m_stop.Position;

        // An end is free when no other stop sits at it; the stop can snap only to a free end, and
        // only within 20 screen pixels of it.
        var allStops = m_display.ColorGradient.GetColorStops();
        bool startFree = !allStops.Any(s => Math.Abs(s.Position) < 1e-6 && Math.Abs(s.Position - m_stop.Position) > 1e-6);
        bool endFree = !allStops.Any(s => Math.Abs(s.Position - 1.0) < 1e-6 && Math.Abs(s.Position - m_stop.Position) > 1e-6);
        bool snapStart = false;
        bool snapEnd = false;

        var view = mouse.View;
        if (view != null && m_line.IsValid)
        {
          var xf = view.ActiveViewport.GetTransform(CoordinateSystem.World, CoordinateSystem.Screen);
          var cursorScreen = new Point2d(xf * newLocation);
          if (startFree && cursorScreen.DistanceTo(new Point2d(xf * m_line.From)) <= 20)
            snapStart = true;
          if (endFree && cursorScreen.DistanceTo(new Point2d(xf * m_line.To)) <= 20)
            snapEnd = true;
        }

        // Example: a stop at 0.4 dragged within 20 pixels of a free start gets position 0; away
        // from both ends a raw parameter of -0.2 is clamped to 0.001.
        if (snapStart)
          newPos = 0.0;
        else if (snapEnd)
          newPos = 1.0;
        else
          newPos = Math.Max(0.001, Math.Min(0.999, newPos));

        var stops = m_display.ColorGradient.GetColorStops().ToList();

        if (snapStart)
          stops.RemoveAll(s => Math.Abs(s.Position) < 1e-6 && Math.Abs(s.Position - m_stop.Position) > 1e-6);
        else if (snapEnd)
          stops.RemoveAll(s => Math.Abs(s.Position - 1.0) < 1e-6 && Math.Abs(s.Position - m_stop.Position) > 1e-6);

        for (int i = 0; i < stops.Count; i++)
        {
          if (Math.Abs(stops[i].Position - m_stop.Position) < 1e-6)
          {
            stops[i] = new ColorStop(stops[i].Color, newPos);
            m_stop = stops[i];
            break;
          }
        }

        m_display.ColorGradient.SetColorStops(stops.OrderBy(s => s.Position).ToArray());

        if (snapStart || snapEnd)
        {
          // Stop snapped to an end of the line — end this drag
          m_dragging = false;
          // The snapped stop is no longer interior: the woken loop finds that the interior stop
          // count differs from the grip count and rebuilds the stop grips, and the anchor at that
          // end now shows the stop's color.
          m_on_gradient_edited();
          m_doc.TimeoutActiveGet();
          return;
        }

        GripLocation = m_line.IsValid
          ? m_line.PointAt(newPos)
          : newLocation; // Fallback if line is invalid for some reason
        GripShape = GripUserInterfaceObjectShape.Circle;
        m_on_gradient_edited();
        m_doc.TimeoutActiveGet();
        base.OnDrag(GripLocation, mouse);
      }

      protected override void OnMouseUp(MouseState mouse)
      {
        // Reapplies the gradient once more after the drag; with m_dragging false, UpdateLocation
        // can move this grip again.
        m_dragging = false;
        m_alt_drag = false;
        m_on_gradient_edited();
        m_doc.Views.Redraw();
        base.OnMouseUp(mouse);
      }

      protected override void OnMouseClick(MouseState mouse)
      {
        // Remove mode acts in OnMouseDown, so the click is only passed on here; otherwise
        // Shift-click opens the color dialog.
        if (m_get_remove_mode())
        {
          base.OnMouseClick(mouse);
          return;
        }

        bool shift = (Keyboard.Modifiers & Keys.Shift) != 0;
        if (shift)
          OpenColorDialogForStop();

        base.OnMouseClick(mouse);
      }

      protected override void OnMouseDoubleClick(MouseState mouse)
      {
        if (m_get_remove_mode())
        {
          base.OnMouseDoubleClick(mouse);
          return;
        }

        OpenColorDialogForStop();
        base.OnMouseDoubleClick(mouse);
      }

      private void OpenColorDialogForStop()
      {
        // Recolors the stop at this grip's position and keeps the list order; the stop grips are
        // not rebuilt because no position changes.
        var color4f = new Color4f(m_stop.Color);
        if (!Dialogs.ShowColorDialog(ref color4f, true))
          return;

        var newColor = color4f.AsSystemColor();
        var stops = m_display.ColorGradient.GetColorStops().ToList();
        for (int i = 0; i < stops.Count; i++)
        {
          if (Math.Abs(stops[i].Position - m_stop.Position) < 1e-6)
          {
            stops[i] = new ColorStop(newColor, stops[i].Position);
            m_stop = stops[i];
            break;
          }
        }
        m_display.ColorGradient.SetColorStops(stops.ToArray());
        GripFillColor = Color.FromArgb(255, newColor.R, newColor.G, newColor.B);
        m_on_gradient_edited();
        m_doc.TimeoutActiveGet();
      }

      protected override bool IsMouseOver(MouseState mouse)
      {
        // Redraws only when the hover state flips, which lets OnDraw show or hide this grip.
        bool over = base.IsMouseOver(mouse);
        if (over != m_mouse_over)
        {
          m_mouse_over = over;
          m_doc.Views.Redraw();
        }
        return over;
      }

      protected override void OnDraw(DrawEventArgs args)
      {
        // Only draw this grip while it is hovered or being dragged.
        if (m_mouse_over || m_dragging)
          base.OnDraw(args);
      }
    }

    // Draws the gradient line and its color stops.
    private sealed class GradientHatchDisplay : DisplayConduit, IDisposable
    {
      /// <summary>
      /// Default gradient used until the command assigns its working gradient.
      /// </summary>
      private ColorGradient m_color_gradient =
        new ColorGradient { GradientType = GradientType.Radial, Repeat = 1.0 };

      /// <summary>
      /// Editing enlarges the markers and draws a solid line in the tracking color; when Editing
      /// and ShowColorStops are both false, nothing is drawn.
      /// </summary>
      public bool Editing;
      public bool ShowColorStops { get; set; }
      /// <summary>
      /// Orients the radial circle; an invalid plane skips the circle.
      /// </summary>
      public Plane HatchPlane { get; set; }

      public ColorGradient ColorGradient
      {
        get => m_color_gradient;
        set
        {
          m_color_gradient = value;
          m_color_gradient?.GetColorStops();
        }
      }

      protected override void DrawOverlay(DrawEventArgs e)
      {
        base.DrawOverlay(e);
        if (m_color_gradient == null)
          return;

        // Marker sizes are 4, 3 and 2 when not editing and 5, 6 and 4 while editing; when not
        // editing, the line is dotted and drawn in the locked-object color.
        int markerOuter = 4;
        int markerMid = 3;
        int markerInner = 2;
        Color borderColor = ApplicationSettings.AppearanceSettings.LockedObjectColor;
        Color lineColor = ApplicationSettings.AppearanceSettings.LockedObjectColor;

        if (Editing)
        {
          markerMid = 6;
          markerOuter = 5;
          markerInner = 4;
          lineColor = ApplicationSettings.AppearanceSettings.TrackingColor;
        }
        else if (!ShowColorStops)
        {
          return;
        }

        var gradLine = new Line(m_color_gradient.StartPoint, m_color_gradient.EndPoint);
        if (!gradLine.IsValid)
          return;

        if (Editing)
          e.Display.DrawLine(gradLine, lineColor);
        else
          e.Display.DrawDottedLine(gradLine, lineColor);

        // Radial gradients: draw the circle through the end point around the start point.
        if (m_color_gradient.GradientType == GradientType.Radial &&
            HatchPlane.IsValid)
        {
          var radius = m_color_gradient.StartPoint.DistanceTo(m_color_gradient.EndPoint);
          if (radius > RhinoMath.ZeroTolerance)
          {
            var gradCircle = new Circle(HatchPlane, m_color_gradient.StartPoint, radius);
            if (gradCircle.IsValid)
              e.Display.DrawCircle(gradCircle, lineColor, 1);
          }
        }

        var cols = m_color_gradient.GetColorStops();
        if (cols == null || cols.Length == 0)
          return;

        // Each stop is drawn as three stacked points, drawn in order at sizes markerMid,
        // markerOuter and markerInner, with the innermost in the stop's color at full alpha.
        foreach (var col in cols)
        {
          var pt = gradLine.PointAt(col.Position);

          e.Display.DrawPoint(pt, PointStyle.RoundActivePoint, markerMid, lineColor);
          e.Display.DrawPoint(pt, PointStyle.RoundActivePoint, markerOuter, borderColor);
          e.Display.DrawPoint(pt, PointStyle.RoundActivePoint, markerInner, Color.FromArgb(255, col.Color.R, col.Color.G, col.Color.B));
        }

        // An end with no stop exactly at 0 or 1, judged from the first and last entries, gets a
        // control-point marker so the line end stays visible.
        if (cols[0].Position != 0.0)
        {
          e.Display.DrawPoint(gradLine.PointAt(0.0), PointStyle.ControlPoint, markerOuter, borderColor);
          e.Display.DrawPoint(gradLine.PointAt(0.0), PointStyle.ControlPoint, markerInner, lineColor);
        }

        if (cols[cols.Length - 1].Position != 1.0)
        {
          e.Display.DrawPoint(gradLine.PointAt(1.0), PointStyle.ControlPoint, markerOuter, borderColor);
          e.Display.DrawPoint(gradLine.PointAt(1.0), PointStyle.ControlPoint, markerInner, lineColor);
        }
      }

      /// <summary>
      /// Dispose only disables the conduit.
      /// </summary>
      public void Dispose()
      {
        this.Enabled = false;
      }
    }
  }
}
