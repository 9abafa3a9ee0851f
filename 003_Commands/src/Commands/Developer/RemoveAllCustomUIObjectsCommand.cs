/*
 * Hidden command that removes every CustomUserInterfaceObject registered with the document's
 * viewport UI, then redraws so the dots disappear. It reports Nothing when there are none.
 */
using Rhino;
using Rhino.Commands;
using Rhino.Display;
using Rhino.Geometry;
using Rhino.UI;
using System.Collections.Generic;

namespace Commands.Commands.Developer
{
    [CommandStyle(Style.Hidden)]
    public class RemoveAllCustomUIObjectsCommand : Command
    {
        public override string EnglishName => "RemoveAllCustomUIObjects";

        protected override Result RunCommand(RhinoDoc doc, RunMode mode)
        {
            var list = doc.ViewUserInterface.Find<CustomUserInterfaceObject>();

            // Find may return null or an empty array. Either case ends without touching the views.
            if (list == null || list.Length == 0)
            {
                return Result.Nothing;
            }

            // Remove them all
            doc.ViewUserInterface.Remove(list);

            // Make sure the viewports redraw to clear them
            doc.Views.Redraw();

            return Result.Success;
        }
    }
}
