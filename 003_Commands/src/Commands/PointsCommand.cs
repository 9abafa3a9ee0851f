/*
 * Collects point locations one by one, drawing the already picked ones while the next is placed,
 * and adds them all to the document when picking ends.
 */
using System.Collections.Generic;
using Rhino;
using Rhino.Commands;
using Rhino.Geometry;
using Rhino.Input.Custom;
using Rhino.UI;

namespace Commands.Commands
{
    public class PointsCommand : Command
    {
        public override string EnglishName => LOC.COMMANDNAME("Points");

        protected override Result RunCommand(RhinoDoc doc, RunMode mode)
        {
            var points = new List<Point3d>();
            Result rc;
            var gp = new GetPoint();
            gp.SetCommandPrompt(Localization.LocalizeString("Location of point object", 594));
            gp.EnableNoRedrawOnExit(true);
            gp.DynamicDraw += (s, e) =>
            {
                foreach (var point in points)
                    e.Display.DrawPoint(point);
            };
            for (; ; )
            {
                // Undo is offered only once a point exists, so RemoveAt below never runs on an
                // empty list.
                gp.AcceptUndo(points.Count > 0);
                gp.Get();
                if (gp.Result() == Rhino.Input.GetResult.Undo)
                {
                    points.RemoveAt(points.Count - 1);
                    continue;
                }

                // Any non-Success result ends the loop; if points were placed, they are still
                // added and the command reports Success.
                rc = gp.CommandResult();
                if (rc != Result.Success)
                    break;
                // After the first point, Enter is accepted to finish, and each point becomes a
                // snap target and the base point for the next pick.
                gp.SetCommandPrompt(Localization.LocalizeString("Location of point object. Press Enter when done", 595));
                gp.AcceptEnterWhenDone(true);
                var point = gp.Point();
                points.Add(point);
                gp.AddSnapPoint(point);
                gp.SetBasePoint(point, false);
            }
            if (points.Count > 0)
            {
                doc.Objects.AddPoints(points);
                rc = Result.Success;
            }
            doc.Views.Redraw();
            return rc;
        }
    }
}
