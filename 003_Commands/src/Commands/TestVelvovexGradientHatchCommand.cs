/*
 * Adds one circular hatch with a linear colour gradient to the document. A new solid hatch pattern
 * is added to the document's pattern table, and its index is used to hatch a radius 10 circle
 * centred at the origin on the XY plane. When Hatch.Create yields at least one hatch, the first
 * gets a blue-to-red gradient along X and is added to the document. Otherwise the command returns
 * Failure.
 */
using Rhino.Commands;
using Rhino.Display;
using Rhino.DocObjects;
using Rhino.Geometry;
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Linq;

namespace Commands.Commands
{
    [Rhino.Commands.CommandStyle(Rhino.Commands.Style.ScriptRunner)]
    public class TestVelvovexGradientHatchCommand : Command
    {
        public override string EnglishName => "TestVelvovexGradientHatch";

        protected override Result RunCommand(Rhino.RhinoDoc doc, RunMode mode)
        {
            var hp = new HatchPattern();
            hp.FillType = HatchPatternFillType.Solid;

            var circle = new Circle(new Plane(new Point3d(0,0,0), new Vector3d(0,0,1)), 10);

            // Add returns the new pattern's index, which Create takes together with rotation 0,
            // scale 1 and the model tolerance.
            var hatches = Rhino.Geometry.Hatch.Create(circle.ToNurbsCurve(),  doc.HatchPatterns.Add(hp), 0, 1, doc.ModelAbsoluteTolerance);

            if(0 < hatches.Count())
            {
                var colorStops = new List<ColorStop>(2)
                {
                    new ColorStop(System.Drawing.Color.Blue, 0),
                    new ColorStop(System.Drawing.Color.Red, 1)
                };
            
                var gradientFill = new Rhino.Display.ColorGradient();
                // The gradient runs from X = -1 to X = 1, a small band in the middle of a circle
                // that spans X = -10 to 10.
                gradientFill.StartPoint = new Point3d(-1, 0, 0);
                gradientFill.EndPoint = new Point3d(1, 0, 0);
                gradientFill.GradientType = Rhino.Display.GradientType.Linear;
                gradientFill.SetColorStops(colorStops);
                
                // Only the first hatch is kept; any others from Create are discarded.
                hatches[0].SetGradientFill(gradientFill);
                doc.Objects.AddHatch(hatches[0]);
                return Result.Success;
            }
              
            return Result.Failure;
        }

    }
}
