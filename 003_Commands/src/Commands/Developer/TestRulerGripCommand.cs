/*
 * Puts a draggable grip on a 20-unit line along X from the origin. The grip draws unit ticks and
 * stays on the line, clamped to 0 to 20 units from its start, and snaps to whole units while Shift
 * is held. The command waits at an option prompt while the user drags. It removes the grip by its
 * group id when the loop ends.
 */
using System;
using System.Drawing;
using System.Threading;
using Rhino;
using Rhino.Commands;
using Rhino.Display;
using Rhino.Geometry;
using Rhino.UI;
using Rhino.UI.Gumball;
using Rhino.Input;
using Rhino.Input.Custom;

namespace Commands.Commands.Developer
{
    // Grip constrained to a baseline curve. Snaps to integer locations when Shift is held.
    class RulerGrip : GripUserInterfaceObject
    {
        readonly LineCurve m_baseline;

        /// <summary>
        /// The grip starts at the origin and moves to the baseline start only when the baseline is
        /// valid.
        /// </summary>
        public RulerGrip(LineCurve baseline) : base(Point3d.Origin)
        {
            m_baseline = baseline;
            GripShape = GripUserInterfaceObjectShape.Circle;
            GripFillColor = Color.White;
            GripColor = Color.Black;
            GripRadius = 6; // pixels

            if (m_baseline != null && m_baseline.IsValid)
            {
                // The grip can only move along the baseline.
                Constrain(m_baseline);
                GripLocation = m_baseline.PointAtStart;
            }
        }

        protected override void OnDraw(DrawEventArgs args)
        {
            if (m_baseline == null || !m_baseline.IsValid)
                return;

            var yAxis = Vector3d.YAxis;
            // This draws 21 ticks at lengths 0 to 20. Ticks at 0, 5, 10, 15 and 20 are 1 unit long
            // and the rest 0.5. They always point along world Y, and any length beyond the curve
            // is skipped.
            for (int i = 0; i <= 20; i++)
            {
                double length = i;
                if (m_baseline.LengthParameter(length, out var t))
                {
                    var point = m_baseline.PointAt(t);
                    double tickLength = i % 5 == 0 ? 1.0 : 0.5;
                    args.Display.DrawLine(point, point + yAxis * tickLength, Color.Red, 1);
                }
            }

            // The base call draws the grip after the ticks, so the grip sits on top of them.
            base.OnDraw(args);
        }

        protected override void OnDrag(Point3d newLocation, MouseState mouse)
        {
            if (m_baseline == null || !m_baseline.IsValid)
            {
                base.OnDrag(newLocation, mouse);
                return;
            }

            // If there is no closest point, the raw mouse location goes to the base drag
            // unchanged.
            if (!m_baseline.ClosestPoint(newLocation, out double paramAtLocation))
            {
                base.OnDrag(newLocation, mouse);
                return;
            }

            double distanceFromStart = 0.0;
            // Distance is the arc length from the domain start to the projected parameter, so a
            // drag at or before the start gives 0.
            if (paramAtLocation > m_baseline.Domain.Min)
            {
                var interval = new Interval(m_baseline.Domain.Min, paramAtLocation);
                distanceFromStart = m_baseline.GetLength(interval);
            }

            // Snap to integer distances while Shift is pressed
            if ((Eto.Forms.Keyboard.Modifiers & Eto.Forms.Keys.Shift) != 0)
                distanceFromStart = Math.Round(distanceFromStart);

            // The clamp keeps the result on the ruler. With Shift, x = 7.6 rounds to 8, and a drag
            // at x = 25 projects to the end and gives 20.
            if (distanceFromStart < 0) distanceFromStart = 0;
            if (distanceFromStart > 20) distanceFromStart = 20;

            Point3d newPoint = m_baseline.PointAtStart;
            // If LengthParameter fails, the grip falls back to the baseline start.
            if (m_baseline.LengthParameter(distanceFromStart, out var t))
                newPoint = m_baseline.PointAt(t);

            GripLocation = newPoint;
            RhinoApp.SetCommandPrompt(string.Format("Drag location: {0:0.###}", distanceFromStart));

            // The base receives the snapped point, not the raw mouse location.
            base.OnDrag(newPoint, mouse);
        }
    }

    [CommandStyle(Style.ScriptRunner)]
    public sealed class RulerGripCommand : Command
    {
        public override string EnglishName => "TestRulerGrip";

        protected override Result RunCommand(RhinoDoc doc, RunMode mode)
        {
            // Define the ruler's baseline curve
            var baseline = new LineCurve(new Point3d(0, 0, 0), new Point3d(20, 0, 0));

            // Add the grip to the view's user interface with this command's Id as group
            var grip = new RulerGrip(baseline);
            // Tagging the grip with the command's Id lets RemoveByGroupId take it out in one call.
            doc.ViewUserInterface.Add(grip, Id);
            doc.Views.Redraw();

            // Drag the grip with the mouse; press Enter to finish.
            var go = new GetOption();
            go.SetCommandPrompt("Drag the grip along the ruler. Press Enter to finish.");
            go.AcceptNothing(true);
            go.AcceptEnterWhenDone(true);

            // Enter or Cancel ends the loop and a timeout prompts again. Any other result also
            // ends it.
            while (true)
            {
                var res = go.Get();
                if (res == GetResult.Nothing || res == GetResult.Cancel)
                    break;
                if (res == GetResult.Timeout)
                    continue;
                break;
            }

            doc.ViewUserInterface.RemoveByGroupId(Id);

            // Success is returned even when the user cancelled.
            return Result.Success;
        }
    }
}
