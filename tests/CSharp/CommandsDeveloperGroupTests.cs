/*
 * Each test opens a CommandsTests.Session, runs one developer command by name through s.Run and
 * checks what it leaves behind: display attributes, new geometry, document tables or lines in
 * s.Text. Object ids and typed values are appended to the command line as the answers the command
 * prompts for. The one test that gets a dialog answers it from a HeadlessPlatform.Showing handler
 * and removes that handler in a finally block, so no later test inherits it. The "Host commands"
 * collection keeps xUnit from running these tests in parallel with other tests of that collection.
 */
using System;
using System.Linq;
using Eto.Forms;
using Rhino;
using Rhino.Display;
using Rhino.DocObjects;
using Rhino.Geometry;
using Xunit;

namespace Tests
{
  /// <summary>More developer and test commands of part 003, run from the host's command registry.</summary>
  [Collection("Host commands")]
  public class CommandsDeveloperGroupTests
  {
    [Fact]
    public void GhostedShineAndTransparencyAreSetOnBothFaces()
    {
      using (var s = new CommandsTests.Session())
      {
        s.Run("TestQualeRexSetGhostedShineAndTransparency");
        // The Ghosted mode is looked up again after the run, so the asserts read the attributes
        // the command stored, not a copy taken before it.
        var attrs = DisplayModeDescription.FindByName("Ghosted").DisplayAttributes;
        Assert.Equal(127, attrs.FrontMaterialShine);
        Assert.Equal(127, attrs.BackMaterialShine);
        // Assert.Equal on doubles without a precision argument needs an exact match, so 0.35 must
        // be stored and read back unchanged.
        Assert.Equal(0.35, attrs.FrontMaterialTransparency);
        Assert.Equal(0.35, attrs.BackMaterialTransparency);
        Assert.Contains("FrontShine:", s.Text);
      }
    }

    [Fact]
    public void FilletSrfCrvFitsCirclesTangentToTheSurfaceThroughTheCurve()
    {
      using (var s = new CommandsTests.Session())
      {
        // A 20 by 20 plane at z = 0, with a line crossing its whole width at y = 10 and height 3.
        var srf = s.Doc.Objects.AddSurface(new PlaneSurface(Plane.WorldXY, new Interval(0, 20), new Interval(0, 20)));
        var crv = s.Doc.Objects.AddCurve(new LineCurve(new Point3d(0, 10, 3), new Point3d(20, 10, 3)));
        // The surface id comes first and the curve id second, in the order the command asks for
        // them.
        s.Run("testFilletSrfCrvIntersect " + srf + " " + crv);
        // One "Converged. all good" line is expected for each fitted circle, which is why the
        // count of 41 matches the 41 closed curves checked next.
        Assert.Equal(41, s.Text.Split('\n').Count(l => l.Trim() == "Converged. all good"));
        var circles = s.Doc.Objects.OfType<CurveObject>().Select(o => o.CurveGeometry).Where(c => c.IsClosed).ToArray();
        Assert.Equal(41, circles.Length);
        foreach (var c in circles)
        {
          Assert.True(c.TryGetCircle(out var circle));
          // Radius 5 on the surface: the centre is 5 above it, and the curve point lies on the circle.
          Assert.Equal(5.0, circle.Center.Z, 3);
          // The point (centre x, 10, 3) is the curve point at the centre's x. With the centre at
          // height 5 the z gap is 2, so a distance of 5 needs (y − 10)² = 25 − 4 = 21, which puts
          // the centre at y = 10 ± √21.
          Assert.Equal(5.0, circle.Center.DistanceTo(new Point3d(circle.Center.X, 10, 3)), 3);
        }
      }
    }

    [Fact]
    public void FilletSrfCrvSelectsNothingWithoutASurface()
    {
      using (var s = new CommandsTests.Session())
      {
        var crv = s.Doc.Objects.AddCurve(new LineCurve(new Point3d(0, 10, 3), new Point3d(20, 10, 3)));
        // Only the curve is picked, so no surface is chosen; no convergence line may appear and no
        // closed curve may be added.
        s.Run("testFilletSrfCrvIntersect " + crv);
        Assert.DoesNotContain("Converged", s.Text);
        Assert.DoesNotContain(s.Doc.Objects.OfType<CurveObject>(), o => o.CurveGeometry.IsClosed);
      }
    }

    [Fact]
    public void FilletIntersectRollsABallAlongAPickedBoxEdge()
    {
      using (var s = new CommandsTests.Session())
      {
        // A 2 × 3 × 4 box at the origin; its brep is read back from the document to find the edge
        // index.
        var box = s.Doc.Objects.AddBox(new Box(Plane.WorldXY, new Interval(0, 2), new Interval(0, 3), new Interval(0, 4)));
        var brep = ((BrepObject)s.Doc.Objects.FindId(box)).BrepGeometry;
        // The edge along y where the bottom (z = 0) and the side x = 0 meet, picked as the curve asked for.
        int edge = Enumerable.Range(0, brep.Edges.Count).Single(i => new[] { brep.Edges[i].PointAtStart, brep.Edges[i].PointAtEnd }.All(p => p.X == 0 && p.Z == 0));
        // The ":e" suffix picks an edge of the box as a sub-object, Radius=0.5 sets the option and
        // the trailing "" ends the prompt.
        s.Run("testFilletIntersect " + box + ":e" + edge + " Radius=0.5 \"\"");
        Assert.Contains("Command testFilletIntersect: Success", s.Text);
        // The ball of radius 0.5 touches the bottom at x = 0.5 and the side at z = 0.5 all along the edge.
        var rails = s.Doc.Objects.OfType<CurveObject>().Select(o => o.CurveGeometry).OfType<PolylineCurve>().ToArray();
        Assert.Equal(2, rails.Length);
        // Each rail is checked vertex by vertex with a tolerance of 1e-3, so a rail that strays
        // from its line anywhere fails.
        Assert.Contains(rails, r => r.TryGetPolyline(out var pl) && pl.All(p => Math.Abs(p.X - 0.5) < 1e-3 && Math.Abs(p.Z) < 1e-3));
        Assert.Contains(rails, r => r.TryGetPolyline(out var pl) && pl.All(p => Math.Abs(p.X) < 1e-3 && Math.Abs(p.Z - 0.5) < 1e-3));
      }
    }

    [Fact]
    public void AnalysisModePlumbingReachesTheOverridesThroughACapture()
    {
      using (var s = new CommandsTests.Session())
      {
        // The object count is taken first so that the check after the run shows the command
        // removed everything it added.
        int before = s.Doc.Objects.Count();
        s.Run("TestBillAnalysisModePlumbing");
        Assert.DoesNotContain("-> FAIL", s.Text);
        Assert.Contains("TestBillAnalysisModePlumbing: ALL PASS", s.Text);
        // The objects it seeded are gone again.
        Assert.Equal(before, s.Doc.Objects.Count());
      }
    }

    [Fact]
    public void SetAnnotationStyleFontReplacesTheFontOfTheCheckedGroup()
    {
      using (var s = new CommandsTests.Session())
      {
        int a = s.Doc.DimStyles.Add("Style A");
        int b = s.Doc.DimStyles.Add("Style B");
        // The first installed quartet with a regular face gives a family name that exists on the
        // machine running the test.
        var family = Font.InstalledFontsAsQuartets().First(q => q.HasRegularFont).QuartetName;
        // The handler ignores any widget that is not a Dialog<bool>. In the dialog it ticks the
        // first check box, selects the family by key, then presses Apply and Close.
        EventHandler<Eto.Headless.ShowingEventArgs> showing = (o, e) =>
        {
          var dlg = e.Widget as Dialog<bool>;
          if (dlg == null) return;
          var controls = dlg.Children.ToList();
          controls.OfType<CheckBox>().First().Checked = true;
          controls.OfType<DropDown>().First().SelectedKey = family;
          controls.OfType<Button>().First(x => x.Text == "Apply").PerformClick();
          controls.OfType<Button>().First(x => x.Text == "Close").PerformClick();
        };
        Eto.Headless.HeadlessPlatform.Showing += showing;
        // The finally block removes the handler, so dialogs shown by later tests are not answered
        // by this one.
        try { s.Run("TestSetAnnotationStyleFont"); }
        finally { Eto.Headless.HeadlessPlatform.Showing -= showing; }
        // Both new styles share one font, so they form one group and both change.
        Assert.Equal(family, s.Doc.DimStyles[a].Font.FamilyName);
        Assert.Equal(family, s.Doc.DimStyles[b].Font.FamilyName);
        Assert.Contains("Set font on", s.Text);
        Assert.Contains("Command TestSetAnnotationStyleFont: Success", s.Text);
      }
    }
  }
}
