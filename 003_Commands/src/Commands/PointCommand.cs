/*
 * Asks for one location and, on success, adds a point object there and redraws; otherwise it
 * returns the get result with nothing added.
 */
using Rhino;
using Rhino.Commands;
using Rhino.Geometry;
using Rhino.UI;

namespace Commands.Commands
{
    public class PointCommand : Command
    {
        public override string EnglishName => LOC.COMMANDNAME("Point");

        protected override Result RunCommand(RhinoDoc doc, RunMode mode)
        {
            Result rc = Rhino.Input.RhinoGet.GetPoint(Localization.LocalizeString("Location of point object", 593), false, out Point3d point);
            if (rc == Result.Success)
            {
                doc.Objects.AddPoint(point);
                doc.Views.Redraw();
            }
            return rc;
        }
    }
}
