#if (RHINO_SDK)
using System;
using System.Collections.Generic;
using Rhino;
using Rhino.Commands;
using Rhino.Display;
using Rhino.Geometry;

namespace Commands.Commands.Developer
{
    [CommandStyle(Style.Hidden)]
    public class TestStyledPoints : Command
    {
        private DisplayPointSet _points;

        public override string EnglishName
        {
            get { return "TestStyledPoints"; }
        }

        protected override Result RunCommand(RhinoDoc doc, RunMode mode)
        {
            if (_points is null)
            {
                var rnd = new Random();
                var dp = new List<DisplayPoint>(100000);
                for (int i = 0; i < 100000; i++)
                {
                    var pt = new Point3d(rnd.NextDouble() * 10000, rnd.NextDouble() * 10000, rnd.NextDouble() * 10000);
                    var d = new DisplayPoint(pt);
                    d.Diameter = (float)20;
                    d.PointStyle = (PointStyle)(i % 10);
                    var c = rnd.Next(255);
                    var c2 = rnd.Next(255);
                    var c3 = rnd.Next(255);
                    d.FillColor = System.Drawing.Color.FromArgb(c, c2, c3);
                    c = rnd.Next(255);
                    c2 = rnd.Next(255);
                    c3 = rnd.Next(255);
                    d.StrokeColor = System.Drawing.Color.FromArgb(c, c2, c3);
                    dp.Add(d);
                }

                _points = DisplayPointSet.Create(dp);

                DisplayPipeline.PostDrawObjects += DisplayPipeline_PostDrawObjects;
                DisplayPipeline.CalculateBoundingBox += DisplayPipeline_CalculateBoundingBox;
                DisplayPipeline.CalculateBoundingBoxZoomExtents += DisplayPipeline_CalculateBoundingBox;
            }
            else
            {
                _points.Dispose();
                _points = null;
                DisplayPipeline.PostDrawObjects -= DisplayPipeline_PostDrawObjects;
                DisplayPipeline.CalculateBoundingBox -= DisplayPipeline_CalculateBoundingBox;
                DisplayPipeline.CalculateBoundingBoxZoomExtents -= DisplayPipeline_CalculateBoundingBox;
            }

            doc.Views.Redraw();

            return Result.Success;
        }

        private void DisplayPipeline_CalculateBoundingBox(object sender, CalculateBoundingBoxEventArgs e)
        {
            e.IncludeBoundingBox(new BoundingBox(0, 0, 0, 10000, 10000, 10000));
        }

        private void DisplayPipeline_PostDrawObjects(object sender, DrawEventArgs e)
        {
            e.Display.DrawPoints(_points);
        }
    }
}
#endif
