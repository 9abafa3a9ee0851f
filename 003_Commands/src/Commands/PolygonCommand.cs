/*
 * Prompts for a polygon using the side count and inscribed choice stored in settings (5 sides and
 * inscribed by default) and adds it as a polyline.
 */
using Rhino;
using Rhino.Commands;
using Rhino.Geometry;
using Rhino.Input;
using Rhino.Input.Custom;
using Rhino.UI;

namespace Commands.Commands
{
    public class PolygonCommand : Command
    {
        public override string EnglishName => LOC.COMMANDNAME("Polygon");

        protected override Result RunCommand(RhinoDoc doc, RunMode mode)
        {
            int sides = Settings.GetInteger("NumberSides", 5);
            bool inscribed = Settings.GetBool("Inscribed", true);
            Result rc = RhinoGet.GetPolygon(true, ref sides, ref inscribed, out Polyline polyline);
            if (rc != Result.Success)
                return rc;
            // Settings are written only after a successful get, so a cancelled run keeps the
            // previous choices.
            Settings.SetInteger("NumberSides", sides);
            Settings.SetBool("Inscribed", inscribed);
            doc.Objects.AddPolyline(polyline);
            doc.Views.Redraw();

            return Result.Success;
        }
    }
}
