/*
 * Resets the display order of the objects the user picks to zero, then redraws the views.
 * Subobject picking is off, so each pick is a whole object. A cancelled pick returns the getter's
 * result, and finishing with no objects returns Failure.
 */
using System;

using Rhino;
using Rhino.Commands;
using Rhino.DocObjects;
using Rhino.Geometry;
using Rhino.Input;
using Rhino.Input.Custom;
using Rhino.UI;

namespace Commands.Commands
{
    public class ClearDrawOrderCommand : Command
    {
        public override string EnglishName => LOC.COMMANDNAME("ClearDrawOrder");

        protected override Result RunCommand(RhinoDoc doc, RunMode mode)
        {
            using (GetObject go = new GetObject())
            {
                go.SubObjectSelect = false;
                // A minimum of 0 with a maximum of 0 lets the user pick any number of objects,
                // including none, and finish with Enter.
                go.GetMultiple(0, 0);
                if (go.CommandResult() != Result.Success) { return go.CommandResult(); }

                var objectCount = go.ObjectCount;
                // Pressing Enter with nothing picked still gives the getter a Success result, so
                // the object count is checked here and an empty pick is reported as Failure.
                if (objectCount < 1) { return Result.Failure; }

                for (var i = 0; i < objectCount; i++)
                {
                    // Whole objects are picked, so Object() on each reference returns the document
                    // object whose attributes are edited.
                    var rhObj = go.Object(i).Object();
                    rhObj.Attributes.DisplayOrder = 0;
                    // The display order edited on the attributes reaches the document object only
                    // through CommitChanges, so it runs once per object.
                    rhObj.CommitChanges();
                }
            }

            doc.Views.Redraw();
            return Result.Success;
        }
    }
}
