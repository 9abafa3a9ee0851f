/*
 * Removes the active-in-viewport override for one viewport from chosen model-space objects,
 * reversing what IsolateToViewport applies.
 */
using System;
using Rhino;
using Rhino.Geometry;
using Rhino.Commands;
using Rhino.DocObjects;
using Rhino.Input;
using Rhino.Input.Custom;

namespace Commands.Commands
{
  [CommandStyle(Style.Hidden)]
  public class UnisolateToViewportCommand : Rhino.Commands.Command
  {
    public override string EnglishName => "UnisolateFromViewport";

    protected override Result RunCommand(RhinoDoc doc, RunMode mode)
    {
      // Only model or detail viewports carry these overrides, so page space cancels the command.
      if (doc.ActiveSpace != ActiveSpace.ModelSpace)
      {
        RhinoApp.WriteLine($"Must have a detail or a model viewport active to run this command");
        return Result.Cancel;
      }

      var go = new GetObject();
      go.SetCustomGeometryFilter((obj, _, _) => obj.Attributes.Space != ActiveSpace.PageSpace);
      var get_rc = go.GetMultiple(1, 0);
      switch (get_rc)
      {
        case GetResult.Object:
          // Uses the viewport the objects were picked in, otherwise the active viewport of the
          // active view.
          var view_id = (go.View() ?? doc.Views.ActiveView).ActiveViewportID;

          for (int i = 0; i < go.ObjectCount; i++)
          {
            var obj_ref = go.Object(i);
            var attributes = obj_ref.Object().Attributes;
            // Only the override for this viewport is removed; overrides for other viewports stay.
            attributes.RemoveActiveInViewportOverride(view_id, true);
            // The change is quiet only when the command is not run interactively.
            doc.Objects.ModifyAttributes(obj_ref, attributes, mode != RunMode.Interactive);
          }
          break;
      }
      return Result.Success;
    }
  }
}
