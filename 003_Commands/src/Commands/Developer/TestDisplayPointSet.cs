/*
 * Hidden command that works as a toggle, using the _points field to remember its state between
 * runs. The first run builds 100,000 randomly placed and colored points inside a 10000-unit cube,
 * packs them into a DisplayPointSet and hooks drawing and bounding-box events. The next run
 * disposes the set and unhooks the same handlers. Every run ends with a redraw.
 */
using System;
using System.Collections.Generic;
using Rhino;
using Rhino.Commands;
using Rhino.Display;
using Rhino.Geometry;

namespace Commands.Commands.Developer
{
  [CommandStyle(Style.Hidden)]
  public class TestDisplayPointSet : Command
  {
    DisplayPointSet _points;

    public override string EnglishName => "TestDisplayPointSet";

    protected override Result RunCommand(RhinoDoc doc, RunMode mode)
    {
      if (_points == null)
      {
        var random = new System.Random();
        var rvs = new List<DisplayPoint>(100000);
        var dpa = new DisplayPointAttributes();
        for (var i = 0; i < 100000; i++)
        {
          var x = random.NextDouble() * 10000;
          var y = random.NextDouble() * 10000;
          var z = random.NextDouble() * 10000;
          dpa.Diameter = 20;
          // Cycles the point style through values 0 to 9 as i increases.
          dpa.PointStyle = (PointStyle)(i % 10);
          // Next(255) returns values from 0 to 254, so each color channel stays within the valid
          // 0–255 range.
          var r = random.Next(255);
          var g = random.Next(255);
          var b = random.Next(255);
          dpa.FillColor = System.Drawing.Color.FromArgb(r, g, b);
          r = random.Next(255);
          g = random.Next(255);
          b = random.Next(255);
          dpa.StrokeColor = System.Drawing.Color.FromArgb(r, g, b);

          var pt = new DisplayPoint(new Point3d(x, y, z)).WithAttributes(dpa);
          rvs.Add(pt);
        }
        _points = DisplayPointSet.Create(rvs);
        DisplayPipeline.PostDrawObjects += DisplayPipeline_PostDrawObjects;
        DisplayPipeline.CalculateBoundingBox += DisplayPipeline_CalculateBoundingBox;
        // The same handler serves both events, so zoom extents also take in the whole point cube.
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
      // This box matches the 0–10000 range used to generate the coordinates, so every point lies
      // inside it.
      e.IncludeBoundingBox(new BoundingBox(0, 0, 0, 10000, 10000, 10000));
    }

    private void DisplayPipeline_PostDrawObjects(object sender, DrawEventArgs e)
    {
      var defaultAttributes = new DisplayPointAttributes();
      var dpa = new DisplayPointAttributes();
      dpa.PointStyle = (PointStyle)10;
      dpa.FillColor = System.Drawing.Color.Red;
      dpa.Diameter = 40;

      e.Display.DrawPoints(_points, defaultAttributes, dpa);
    }
  }
}
