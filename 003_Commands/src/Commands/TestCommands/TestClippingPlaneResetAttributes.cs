/*
 * Resets selected clipping planes in two optional ways: it removes their custom section style and
 * removes every viewport they clip. Both choices are OptionToggle values seeded from the plug-in
 * settings and confirmed at a repeating prompt. They are written back to the settings only after
 * the objects have been processed. All object edits happen inside one undo record, so they can be
 * undone together.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using Rhino;
using Rhino.Commands;
using Rhino.DocObjects;
using Rhino.Input;
using Rhino.Input.Custom;
using Rhino.UI;

namespace Commands.Commands.TestCommands
{
  [Rhino.Commands.CommandStyle(Rhino.Commands.Style.ScriptRunner)]
  public class TestClippingPlaneResetAttributes : Command
  {
    public TestClippingPlaneResetAttributes()
    {
      Instance = this;
    }

    public static TestClippingPlaneResetAttributes Instance { get; private set; }

    public override string EnglishName => "TestClippingPlaneResetAttributes";

    protected override Rhino.Commands.Result RunCommand(RhinoDoc doc, RunMode mode)
    {
      var go = new GetObject();
      go.SetCommandPrompt(Localization.LocalizeString("Select clipping planes", 2385));
      // GetMultiple(1, 0) asks for at least one object, with no upper limit.
      go.GetMultiple(1, 0);
      if (go.Result() != GetResult.Object)
        return Rhino.Commands.Result.Cancel;
      var rhino_objects = go.Objects();

      var onoff_list = new List<string>()
      {
        Localization.LocalizeString("Off", 2386),
        Localization.LocalizeString("Reset", 2387),
      };

      // Both toggles default to true, the Reset side, when no setting is stored.
      var toggle_sections = new OptionToggle(Settings.GetBool("Sections", true), onoff_list[0], onoff_list[1]);
      var toggle_views = new OptionToggle(Settings.GetBool("Views", true), onoff_list[0], onoff_list[1]);

      var go_purge = new GetOption();
      go_purge.AcceptNothing(true);
      go_purge.SetCommandPrompt(Localization.LocalizeString("Select attributes to purge", 2388));
      go_purge.AddOptionToggle("SectionStyles", ref toggle_sections);
      go_purge.AddOptionToggle("Views", ref toggle_views);
      using (new RhinoDocUndoRecord(doc, Localization.LocalizeString("Clipping Plane Reset", 2616)))
      {
        // Each option click returns GetResult.Option and shows the prompt again. The loop ends on
        // Enter, which AcceptNothing allows, or on cancel.
        while (go_purge.Get() == GetResult.Option) { }
        if (go_purge.Result() == GetResult.Cancel)
          return Rhino.Commands.Result.Cancel;
        foreach (var rhino_object in rhino_objects)
        {
          // Only objects that cast to ClippingPlaneObject are written back below.
          var plane_object = rhino_object.Object() as ClippingPlaneObject;
          // The attributes are edited on a duplicate and applied to the clipping plane in a single
          // assignment.
          var attributes = rhino_object.Object().Attributes.Duplicate();
          if (toggle_sections.CurrentValue)
            attributes.RemoveCustomSectionStyle();

          if (plane_object != null)
          {
            var viewports = plane_object.ClippingPlaneGeometry.ViewportIds();
            // Viewport ids are removed one at a time, and only when the Views toggle is on.
            if (viewports.Any() && toggle_views.CurrentValue)
            {
              foreach (var viewport_id in viewports)
                plane_object.ClippingPlaneGeometry.RemoveClipViewportId(viewport_id);
            }
            plane_object.Attributes = attributes;
            plane_object.CommitChanges();
            // Replace swaps the referenced document object for the edited one, inside the
            // surrounding undo record.
            doc.Objects.Replace(rhino_object, plane_object);
          }
        }
      }

      // The toggles are saved once the purge prompt has been accepted.
      Settings.SetBool("Sections", toggle_sections.CurrentValue);
      Settings.SetBool("Views", toggle_views.CurrentValue);

      return Rhino.Commands.Result.Success;
    }
  }
}
