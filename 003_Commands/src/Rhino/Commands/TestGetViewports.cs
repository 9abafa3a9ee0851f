/*
 * Prompts for one or more viewports, prints the id and name of each chosen viewport, and returns
 * the prompt's result unchanged.
 */
using Rhino;
using Rhino.Commands;
using Rhino.Display;
using Rhino.DocObjects;
using Rhino.Geometry;
using Rhino.Input;

namespace Rhino.Commands
{
    [CommandStyle(Style.Scriptable)]
    public class TestGetViewports : Command
    {
        public override string EnglishName => "TestGetViewports";

        protected override Result RunCommand(RhinoDoc doc, RunMode mode)
        {
            var rhino_doc = RhinoDoc.ActiveDoc;
            var rc = RhinoGet.GetViewports("Select viewports", out var viewports);
            // Output depends on the array being non-null rather than on rc, so nothing is printed
            // when no viewports came back.
            if (viewports != null)
            {
                for (int i = 0; i < viewports.Length; i++)
                {
                    RhinoApp.WriteLine("Selected viewport {0} \"{1}\"", viewports[i].Id, viewports[i].Name);
                }
            }
            return rc;
        }
    }
}
