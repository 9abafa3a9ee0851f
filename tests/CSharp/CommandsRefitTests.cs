using System;
using System.Linq;
using Rhino.DocObjects;
using Rhino.Geometry;
using Xunit;

namespace Tests
{
  /// <summary>The surface refit tools of part 003 (RefitTrim, SplitRefitSurface, FitCurveToSurface and their test commands) and the text test commands beside them, run from the host by name.</summary>
  [Collection("Host commands")]
  public class CommandsRefitTests
  {
    static Guid AddNamed(CommandsTests.Session s, GeometryBase geometry, string name)
    {
      return s.Doc.Objects.Add(geometry, new ObjectAttributes { Name = name });
    }

    // A square face 10 by 10 in the world XY plane, and a line 3 above it crossing it from left to right.
    static void AddSquareAndCrossingLine(CommandsTests.Session s)
    {
      AddNamed(s, Brep.CreateFromCornerPoints(new Point3d(0, 0, 0), new Point3d(10, 0, 0), new Point3d(10, 10, 0), new Point3d(0, 10, 0), 0.001), "Srf");
      AddNamed(s, new LineCurve(new Point3d(-1, 4, 3), new Point3d(11, 6, 3)), "Crv");
    }

    static Brep[] Breps(CommandsTests.Session s) { return s.Doc.Objects.Select(o => o.Geometry).OfType<Brep>().ToArray(); }

    [Fact]
    public void RefitTrimReplacesTheFaceWithBezierPiecesSplitAtTheKnotPicked()
    {
      using (var s = new CommandsTests.Session())
      {
        // The top edge (edge 2) is trimmed: it runs across the surface in U from (10,10) to (0,5).
        AddNamed(s, Brep.CreateFromCornerPoints(new Point3d(0, 0, 0), new Point3d(10, 0, 0), new Point3d(10, 10, 0), new Point3d(0, 5, 0), 0.001), "Srf");
        s.Run("-RefitTrim Srf:e2 CreateBeziers=Yes EditKnots 5,2,0 \"\" \"\"");
        Assert.Contains("Command RefitTrim: Success", s.Text);
        // The input is deleted (DeleteInput is on by default): only the two pieces are left.
        var areas = Breps(s).Select(b => b.GetArea()).OrderBy(a => a).ToArray();
        Assert.Equal(2, areas.Length);
        Assert.Equal(31.25, areas[0], 6);
        Assert.Equal(43.75, areas[1], 6);
      }
    }

    [Fact]
    public void RefitTrimRefusesAnEdgeThatDoesNotRunAcrossTheSurface()
    {
      using (var s = new CommandsTests.Session())
      {
        // A corner cut off: edge 2 runs from the east side to the north side.
        var input = AddNamed(s, Brep.CreateFromCornerPoints(new Point3d(0, 0, 0), new Point3d(10, 0, 0), new Point3d(10, 6, 0), new Point3d(6, 10, 0), 0.001), "Srf");
        s.Run("-RefitTrim Srf:e2 \"\"");
        Assert.Contains("Cannot refit this edge: it must run across the surface in U or V without turning back.", s.Text);
        Assert.Contains("Command RefitTrim: Cancel", s.Text);
        Assert.NotNull(s.Doc.Objects.FindId(input));
      }
    }

    [Fact]
    public void SplitRefitSurfaceAddsBothSidesOfTheProjectedCurve()
    {
      using (var s = new CommandsTests.Session())
      {
        AddSquareAndCrossingLine(s);
        // Fitted at degree 3 along the line, both sides keep the square's plane and the line's trace.
        s.Run("-SplitRefitSurface Srf Crv Degree=3 \"\"");
        Assert.Contains("Command SplitRefitSurface: Success", s.Text);
        // The input stays (DeleteInput is off); the line, projected down, cuts the square in halves.
        var areas = Breps(s).Select(b => b.GetArea()).ToArray();
        Assert.Equal(3, areas.Length);
        Assert.Equal(new[] { 50.0, 50.0, 100.0 }, areas.Select(a => Math.Round(a, 6)).OrderBy(a => a).ToArray());
      }
    }

    [Fact]
    public void SplitRefitSurfaceCutsAlongAnArcWithBothSidesCurved()
    {
      using (var s = new CommandsTests.Session())
      {
        // The arc through (-1,4), (5,7) and (11,4), 3 above the square: about 64 of it lies below the arc, 36 above
        // (the arc's chord across the square would give 50.9 and 49.1).
        AddNamed(s, Brep.CreateFromCornerPoints(new Point3d(0, 0, 0), new Point3d(10, 0, 0), new Point3d(10, 10, 0), new Point3d(0, 10, 0), 0.001), "Srf");
        AddNamed(s, new ArcCurve(new Arc(new Point3d(-1, 4, 3), new Point3d(5, 7, 3), new Point3d(11, 4, 3))), "Crv");
        s.Run("-SplitRefitSurface Srf Crv Degree=3 \"\"");
        Assert.Contains("Command SplitRefitSurface: Success", s.Text);
        Assert.Equal(new[] { 36.0, 64.0, 100.0 }, Breps(s).Select(b => Math.Round(b.GetArea())).OrderBy(a => a).ToArray());
      }
    }

    [Fact]
    public void FitCurveToSurfaceAddsTheCurveProjectedAndFittedAcrossTheSurface()
    {
      using (var s = new CommandsTests.Session())
      {
        AddSquareAndCrossingLine(s);
        s.Run("-FitCurveToSurface Crv Srf \"\"");
        Assert.Contains("Command FitCurveToSurface: Success", s.Text);
        var fitted = s.Doc.Objects.Select(o => o.Geometry).OfType<NurbsCurve>().Single();
        Assert.True(fitted.PointAtStart.EpsilonEquals(new Point3d(0, 4 + 1 / 6.0, 0), 1e-6));
        Assert.True(fitted.PointAtEnd.EpsilonEquals(new Point3d(10, 6 - 1 / 6.0, 0), 1e-6));
      }
    }

    [Fact]
    public void TestRefitCommandsInsertTheAskedKnotsInEachSpan()
    {
      using (var s = new CommandsTests.Session())
      {
        AddNamed(s, Brep.CreateFromCornerPoints(new Point3d(0, 0, 0), new Point3d(10, 0, 0), new Point3d(10, 10, 0), new Point3d(0, 5, 0), 0.001), "Trimmed");
        s.Run("-TestRefitTrim InsertKnots=1 Trimmed:e2");
        Assert.Contains("Command TestRefitTrim: Success", s.Text);
        var refit = s.Doc.Objects.Select(o => o.Geometry).OfType<NurbsSurface>().Single();
        Assert.Equal(new[] { 0.0, 5.0, 10.0 }, refit.KnotsU.ToArray());

        AddSquareAndCrossingLine(s);
        s.Run("-TestFitCurveToSurface InsertKnots=3 Crv Srf");
        Assert.Contains("Command TestFitCurveToSurface: Success", s.Text);
        var curve = s.Doc.Objects.Select(o => o.Geometry).OfType<NurbsCurve>().Single();
        Assert.Equal(5, curve.Points.Count);
      }
    }

    [Fact]
    public void TestRefitTrimDeviationDisplaySwitchesTheDeviationOptionsOnAndOff()
    {
      using (var s = new CommandsTests.Session())
      {
        try
        {
          s.Run("-TestRefitTrimDeviationDisplay On");
          Assert.Contains("RefitTrim deviation dialog and display are on.", s.Text);
          AddSquareAndCrossingLine(s);
          // With the display on, the getters offer ShowDeviation.
          s.Run("-SplitRefitSurface ShowDeviation=No Srf Crv \"\"");
          Assert.Contains("Command SplitRefitSurface: Success", s.Text);
        }
        finally { s.Run("-TestRefitTrimDeviationDisplay Off"); }
        Assert.Contains("RefitTrim deviation dialog and display are off.", s.Text);
        s.Run("-SplitRefitSurface ShowDeviation=No");
        Assert.Contains("Unknown command option or value: ShowDeviation=No", s.Text);
      }
    }

    [Fact]
    public void TestCreateTextFromRunsBreaksLinesAndTabsAsTheRunsSay()
    {
      using (var s = new CommandsTests.Session())
      {
        s.Run("TestCreateTextFromRuns");
        var text = s.Doc.Objects.Select(o => o.Geometry).OfType<TextEntity>().Single();
        Assert.Equal("first line\n\ttabbed line\nthird line\nlist item 1\n\n", text.PlainText);
      }
    }

    [Fact]
    public void TestTextV9CommandsAddAndEditTheTextTypedInTheTestDialog()
    {
      using (var s = new CommandsTests.Session())
      {
        string typed = "hello";
        EventHandler<Eto.Headless.ShowingEventArgs> type = (sender, e) =>
        {
          var dialog = e.Widget as Rhino.UI.AnnotationsUI.AnnotationTestDialog;
          if (dialog == null) return;
          dialog.TextBox.Text = typed;
          dialog.OkButton.PerformClick();
        };
        Eto.Headless.HeadlessPlatform.Showing += type;
        try
        {
          s.Run("TestTextV9_barebones");
          var id = s.Doc.Objects.Single(o => o.Geometry is TextEntity).Id;
          Assert.Equal("hello", ((TextEntity)s.Doc.Objects.FindId(id).Geometry).PlainText);
          typed = "edited";
          s.Run("TestTextEditV9_barebones " + id);
          Assert.Equal("edited", ((TextEntity)s.Doc.Objects.FindId(id).Geometry).PlainText);
        }
        finally { Eto.Headless.HeadlessPlatform.Showing -= type; }
      }
    }
  }
}
