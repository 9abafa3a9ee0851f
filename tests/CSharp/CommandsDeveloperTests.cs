/*
 * Each test opens a CommandsTests.Session, prepares points, curves, meshes, breps, blocks or
 * settings, then runs one developer command. Object ids, points and options are typed on the
 * command line, with "" pressing Enter to end a prompt. The test then checks the document's
 * tables, the geometry added or replaced, or lines in s.Text. Tests that touch persistent settings
 * or static switches run the command a second time or restore the value in finally, so later tests
 * see the starting state. The few that meet a message box or dialog catch it through
 * HeadlessPlatform.Showing and remove the handler afterwards.
 */
using System;
using System.Linq;
using Rhino;
using Rhino.DocObjects;
using Rhino.Geometry;
using Xunit;

namespace Tests
{
  /// <summary>Runs the developer and test commands of part 003 from the host's command registry.</summary>
  [Collection("Host commands")]
  public class CommandsDeveloperTests
  {
    /// <summary>
    /// Adds a document point at (x, y, 0) and returns its id, so the ids can be joined into a pick
    /// list.
    /// </summary>
    static Guid AddPoint(RhinoDoc doc, double x, double y) { return doc.Objects.AddPoint(new Point3d(x, y, 0)); }

    [Fact]
    public void DeveloperDefaultLightIsNoTableEntry()
    {
      using (var s = new CommandsTests.Session())
      {
        // The command must report success and leave the lights table empty: the default light is
        // not stored as a table entry.
        s.Run("TestBillDefaultLight");
        Assert.Contains("DefaultLight Success", s.Text);
        Assert.Equal(0, s.Doc.Lights.Count);
      }
    }

    [Fact]
    public void DeveloperMergeSearchPathsAddsOnlyNewPackages()
    {
      using (var s = new CommandsTests.Session())
      {
        s.Run("TestMergeSearchPaths");
        // Only trimmed lines holding "/packages/8.0/" are kept, in output order.
        var lines = s.Text.Split('\n').Select(l => l.Trim()).Where(l => l.Contains("/packages/8.0/")).ToArray();
        // The text after the first "8.0/" is compared; for example ".../packages/8.0/abc/1.0.0"
        // gives "abc/1.0.0". Exactly three entries are allowed, so a package merged twice fails
        // the test.
        Assert.Equal(new[] { "abc/1.0.0", "def/1.0.0/net8.0", "ghi/1.0.0" }, lines.Select(l => l.Substring(l.IndexOf("8.0/") + 4)).ToArray());
      }
    }

    [Fact]
    public void DeveloperToggleFlipsTheSettingAndBack()
    {
      using (var s = new CommandsTests.Session())
      {
        // The setting is read with a default of false, so a missing key counts as off. Two runs
        // must bring it back to the starting value.
        bool before = PersistentSettings.RhinoAppSettings.GetBool("AnnotationTextV9IsEnabled", false);
        s.Run("TestToggleAnnotationTextV9IsEnabled");
        Assert.Equal(!before, PersistentSettings.RhinoAppSettings.GetBool("AnnotationTextV9IsEnabled", false));
        s.Run("TestToggleAnnotationTextV9IsEnabled");
        Assert.Equal(before, PersistentSettings.RhinoAppSettings.GetBool("AnnotationTextV9IsEnabled", false));
      }
    }

    [Fact]
    public void DeveloperCreateUniqueBlockRepointsTheSelectedInstanceOnly()
    {
      using (var s = new CommandsTests.Session())
      {
        // The "Part" definition holds one circle of radius 2. Instance a sits at the origin and b
        // at x = 10.
        int idef = s.Doc.InstanceDefinitions.Add("Part", "", Point3d.Origin, new GeometryBase[] { new Circle(2).ToNurbsCurve() });
        var a = s.Doc.Objects.AddInstanceObject(idef, Transform.Identity);
        var b = s.Doc.Objects.AddInstanceObject(idef, Transform.Translation(10, 0, 0));
        // The "" ends object selection, and Part_copy is then typed as the new definition's name.
        s.Run("-CreateUniqueBlock " + a + " \"\" Part_copy");
        var copy = s.Doc.InstanceDefinitions.Find("Part_copy");
        Assert.NotNull(copy);
        Assert.Equal(copy.Id, ((InstanceObject)s.Doc.Objects.FindId(a)).InstanceDefinition.Id);
        Assert.Equal("Part", ((InstanceObject)s.Doc.Objects.FindId(b)).InstanceDefinition.Name);
        // A name that is taken is refused.
        s.Run("-CreateUniqueBlock " + b + " \"\" Part_copy");
        Assert.Contains("Command CreateUniqueBlock: Failure", s.Text);
      }
    }

    [Fact]
    public void QuasarenConvexHullAndEnclosingCircleOfPoints()
    {
      using (var s = new CommandsTests.Session())
      {
        // The four corners of a 4 × 4 square plus its centre, which lies inside the hull and must
        // not appear on it.
        var ids = new[] { AddPoint(s.Doc, 0, 0), AddPoint(s.Doc, 4, 0), AddPoint(s.Doc, 4, 4), AddPoint(s.Doc, 0, 4), AddPoint(s.Doc, 2, 2) };
        string picks = string.Join(" ", ids) + " \"\"";
        s.Run("TestQuasarenConvexHull2D " + picks);
        // The hull, and the same corners again from the returned indices.
        var curves = s.Doc.Objects.OfType<CurveObject>().Select(o => o.CurveGeometry).ToArray();
        // Two curves are expected: the hull and a second polyline rebuilt from the hull's point
        // indices.
        Assert.Equal(2, curves.Length);
        Assert.True(curves[0].IsClosed);
        Assert.True(curves[0].TryGetPolyline(out var polyline));
        // The four corners closed by repeating the first give 5 points.
        Assert.Equal(5, polyline.Count);
        Assert.DoesNotContain(new Point3d(2, 2, 0), polyline);
        Assert.True(curves[1].TryGetPolyline(out var corners));
        // The rebuilt curve must list the same corners in the same order as the hull's first four
        // points.
        Assert.Equal(polyline.Take(4), corners);

        s.Run("TestQuasarenDotNet " + picks);
        var circle = s.Doc.Objects.OfType<CurveObject>().Select(o => o.CurveGeometry).Last();
        for (int i = 0; i < 8; i++)
          Assert.Equal(Math.Sqrt(8), circle.PointAt(circle.Domain.ParameterAt(i / 8.0)).DistanceTo(new Point3d(2, 2, 0)), 6);
        // Four text dots are expected, the same count as the hull corners.
        Assert.Equal(4, s.Doc.Objects.OfType<TextDotObject>().Count());
      }
    }

    [Fact]
    public void IntersectPlaneGeometryAddsTheCrossingPoints()
    {
      using (var s = new CommandsTests.Session())
      {
        var line = s.Doc.Objects.AddLine(new Point3d(-5, 1, 0), new Point3d(5, 1, 0));
        // The three typed points define the plane x = 2. The line at y = 1 runs from x = −5 to 5,
        // so it crosses the plane once, at (2, 1, 0).
        s.Run("TestIntersectPlaneGeometry " + line + " 2,0,0 2,1,0 2,0,1");
        var point = Assert.Single(s.Doc.Objects.OfType<PointObject>());
        Assert.Equal(2, point.PointGeometry.Location.X, 6);
        Assert.Contains("Added 1 intersection result(s).", s.Text);
      }
    }

    [Fact]
    public void GetViewportsTakesTheTypedViewsAndRefusesUnknownNames()
    {
      using (var s = new CommandsTests.Session())
      {
        // The unknown name is reported and skipped while Top and Front are kept; the "" ends the
        // list.
        s.Run("TestGetViewports Top Nowhere Front \"\"");
        Assert.Contains("Unknown view: Nowhere", s.Text);
        Assert.Contains("\"Top\"", s.Text);
        Assert.Contains("\"Front\"", s.Text);
        Assert.Contains("Command TestGetViewports: Success", s.Text);
      }
    }

    [Fact]
    public void IntegrateCurveGivesTheHalfCircleLengthAndStopsWhenCancelled()
    {
      using (var s = new CommandsTests.Session())
      {
        // The hyphen runs the scripted form of the command. The regular expression wants 3.14159
        // followed by further digits, π being half the length of a unit circle.
        s.Run("-TestIntegrate1DCurve");
        Assert.Matches(@"no token: result = 3\.14159\d*, .*-> PASS", s.Text);
        // Cancelling at the fifth integrand evaluation must stop after exactly 5 evaluations and
        // give NaN.
        Assert.Contains("cancel mid-calculation: result = NaN, integrand evaluations = 5 (cancel requested at 5) -> PASS", s.Text);
        Assert.DoesNotContain("FAIL", s.Text);
      }
    }

    [Fact]
    public void AnEscTypedAheadCancelsTheSlowIntegration()
    {
      using (var s = new CommandsTests.Session())
      {
        // Run interactively, the last integration runs until Esc is pressed.
        var run = System.Threading.Tasks.Task.Run(() => s.Run("TestIntegrate1DCurve Esc"));
        Assert.True(run.Wait(TimeSpan.FromSeconds(60)));
        Assert.Matches(@"Esc cancel: canceled, \d+ integrand evaluations, .* result = NaN -> PASS", s.Text);
        Assert.Contains("Command TestIntegrate1DCurve: Success", s.Text);
      }
    }

    [Fact]
    public void CatenaryCommandsHangTheCurvesBetweenTheEnds()
    {
      using (var s = new CommandsTests.Session())
      {
        // All four curves must hang from (0, 10, 0) to (10, 10, 0), checked to 9 decimals.
        s.Run("testCatenary");
        var curves = s.Doc.Objects.OfType<CurveObject>().Select(o => o.CurveGeometry).ToArray();
        Assert.Equal(4, curves.Length);
        foreach (var c in curves)
        {
          Assert.Equal(0, c.PointAtStart.DistanceTo(new Point3d(0, 10, 0)), 9);
          Assert.Equal(0, c.PointAtEnd.DistanceTo(new Point3d(10, 10, 0)), 9);
        }
        // Through (5, 8): the lowest point is there; parameter 2.5 gives the length 2 a sinh(5 / a) = 5 sinh 2.
        Assert.Contains("Apex at 5,8,0,", s.Text);
        // 5 sinh 2 = 18.134302…; printed with the invariant culture and cut to 8 characters, it
        // gives "18.13430", so the command's printed length must match to four decimals.
        Assert.Contains("param 2.5, length " + (5 * Math.Sinh(2)).ToString(System.Globalization.CultureInfo.InvariantCulture).Substring(0, 8), s.Text);
        // The first curve must pass within 1e-3 of (5, 8, 0).
        Assert.True(curves[0].ClosestPoint(new Point3d(5, 8, 0), out double t) && curves[0].PointAt(t).DistanceTo(new Point3d(5, 8, 0)) < 1e-3);
        // The apex case hangs down to the height of the apex point.
        var lowest = curves[3].ToPolyline(0.001, 0.01, 0, 0).ToPolyline().Min(p => p.Y);
        Assert.Equal(0, lowest, 2);

        // The interactive command: ends, the default gravity (minus Y) and a length shorter than the chord fails.
        s.Run("-TestMCatenary Mode=Length 0,0,0 10,0,0 \"\" 8");
        Assert.Contains("Command TestMCatenary: Failure", s.Text);
        s.Run("-TestMCatenary Mode=Length 0,0,0 10,0,0 \"\" 15");
        var hung = s.Doc.Objects.OfType<CurveObject>().Last().CurveGeometry;
        Assert.Equal(15, hung.GetLength(), 2);
        Assert.Matches(@"Approximate achieved tolerance = \d", s.Text);
      }
    }

    [Fact]
    public void ObjectTableTestReadsTheTableAsAList()
    {
      using (var s = new CommandsTests.Session())
      {
        // Three points are added with the Point command at x = 0, 1 and 2, so the table holds
        // objects to read.
        for (int i = 0; i < 3; i++) s.Run("Point " + i + ",0,0");
        s.Run("TestJalveTia");
        // s.Text is passed as the message so that a failure shows the command's output.
        Assert.True(s.Text.Contains("Command TestJalveTia: Success"), s.Text);
      }
    }

    [Fact]
    public void DisplayAttributeTestsReadBackWhatTheSettersStored()
    {
      using (var s = new CommandsTests.Session())
      {
        // The setters and readers run in pairs; each pair prints its own success line.
        s.Run("TestJalveTia4");
        s.Run("TestJalveTia5");
        Assert.Contains("Light/Clipping Diaplay Property Success", s.Text);
        s.Run("TestJalveTia2");
        s.Run("TestJalveTia3");
        Assert.Contains("Shadows/Grid Display Property Success", s.Text);
        s.Run("TestJalveTia6");
        s.Run("TestJalveTia7");
        Assert.Contains("General Display Property Success", s.Text);
        Assert.DoesNotContain("FAILED", s.Text);
      }
    }

    [Fact]
    public void AddPageViewTestPassesAndClosesItsPages()
    {
      using (var s = new CommandsTests.Session())
      {
        // The active view is kept, so the test can check that it is active again after the command
        // closes every page view it made.
        var active = s.Doc.Views.ActiveView;
        s.Run("TestAddPageViewSetActive");
        Assert.Contains("TestAddPageViewSetActive: ALL PASS", s.Text);
        Assert.Empty(s.Doc.Views.GetPageViews());
        Assert.Same(active, s.Doc.Views.ActiveView);
      }
    }

    [Fact]
    public void ConvexHull3DOfACubeHasSixSquareFaces()
    {
      using (var s = new CommandsTests.Session())
      {
        var ids = new System.Collections.Generic.List<Guid>();
        for (int i = 0; i < 8; i++)
          ids.Add(s.Doc.Objects.AddPoint(new Point3d(i & 1, (i >> 1) & 1, (i >> 2) & 1)));
        ids.Add(s.Doc.Objects.AddPoint(new Point3d(0.5, 0.5, 0.5)));
        s.Run("TestQuasarenConvexHull3D " + string.Join(" ", ids) + " \"\"");
        var outlines = s.Doc.Objects.OfType<CurveObject>().Select(o => o.CurveGeometry).ToArray();
        // Six outlines, each a closed square of 5 points with a perimeter of 4.
        Assert.Equal(6, outlines.Length);
        foreach (var c in outlines)
        {
          Assert.True(c.TryGetPolyline(out var pl));
          Assert.Equal(5, pl.Count);
          Assert.Equal(4, pl.Length, 9);
        }
        var hull = Assert.Single(s.Doc.Objects.OfType<MeshObject>()).MeshGeometry;
        // The hull mesh keeps only the 8 corners and splits each square face into two triangles,
        // giving 12 faces.
        Assert.Equal(8, hull.Vertices.Count);
        Assert.Equal(12, hull.Faces.Count);
      }
    }

    [Fact]
    public void MarkNGonsLabelsTheNgonAndTheLooseFaces()
    {
      using (var s = new CommandsTests.Session())
      {
        // A hexagon is one n-gon of four triangles; a plane of one quad has no n-gon.
        var hexagon = new Polyline(Enumerable.Range(0, 6).Select(i => new Point3d(Math.Cos(i * Math.PI / 3), Math.Sin(i * Math.PI / 3), 0)));
        hexagon.Add(hexagon[0]);
        var a = s.Doc.Objects.AddMesh(Mesh.CreateFromClosedPolyline(hexagon));
        s.Run("TestMarkNGons " + a);
        var dot = Assert.Single(s.Doc.Objects.OfType<TextDotObject>());
        Assert.Equal("4", ((TextDot)dot.Geometry).Text);
        // The dot sits at the origin, the hexagon's centre.
        Assert.Equal(0, ((TextDot)dot.Geometry).Point.DistanceTo(Point3d.Origin), 9);

        var b = s.Doc.Objects.AddMesh(Mesh.CreateFromPlane(Plane.WorldXY, new Interval(0, 1), new Interval(0, 1), 1, 1));
        // After this second run the document holds two dots, each reading "4".
        s.Run("TestMarkNGons NGonsOnly " + b);
        Assert.Equal(new[] { "4", "4" }, s.Doc.Objects.OfType<TextDotObject>().Select(d => ((TextDot)d.Geometry).Text).ToArray());
      }
    }

    [Fact]
    public void TextDotUserInterfaceObjectsAreAddedAndRemovedTogether()
    {
      using (var s = new CommandsTests.Session())
      {
        // Each run adds one custom user-interface object at the typed point.
        s.Run("TestTextDotUIObject 1,2,3");
        s.Run("TestTextDotUIObject 4,5,6");
        var dots = s.Doc.ViewUserInterface.OfType<Commands.Commands.Developer.CustomUserInterfaceObject>().ToArray();
        Assert.Equal(2, dots.Length);
        // A right click steps the label back from I to G2.
        dots[0].PerformClick(Rhino.UI.MouseButton.Right);
        Assert.Equal("G2", dots[0].Text);
        // The first removal empties the view's user interface; the second finds nothing and ends
        // with the Nothing result.
        s.Run("RemoveAllCustomUIObjects");
        Assert.Empty(s.Doc.ViewUserInterface);
        s.Run("RemoveAllCustomUIObjects");
        Assert.Contains("Command RemoveAllCustomUIObjects: Nothing", s.Text);
      }
    }

    [Fact]
    public void HatchPatternFromCurvesKeepsTheLinesInsideTheTile()
    {
      using (var s = new CommandsTests.Session())
      {
        // A 45° line inside the 10 × 10 tile given by the two corner points; the two "" end the
        // curve selection and the last prompt.
        var line = s.Doc.Objects.AddLine(new Point3d(0, 0, 0), new Point3d(10, 10, 0));
        int before = s.Doc.HatchPatterns.Count;
        s.Run("TestHatchPattern 0,0,0 10,10,0 " + line + " \"\" \"\"");
        Assert.Equal(before + 1, s.Doc.HatchPatterns.Count);
        // The new pattern becomes the current one, so its index finds it. It holds a single line
        // at π / 4.
        var pattern = s.Doc.HatchPatterns[s.Doc.HatchPatterns.CurrentHatchPatternIndex];
        Assert.Equal("Model Pattern 1", pattern.Name);
        var hatchLine = Assert.Single(pattern.HatchLines);
        Assert.Equal(Math.PI / 4, hatchLine.Angle, 6);
      }
    }

    [Fact]
    public void SplashCardsAndRtfApplyModeKeepTheChosenOptions()
    {
      using (var s = new CommandsTests.Session())
      {
        // The settings are looked up by their plug-in id and read with a default of true; two runs
        // flip the value and bring it back.
        var settings = PersistentSettings.FromPlugInId(new Guid("22b59a32-7fa8-45a9-940c-8e04d58cb3a9"));
        bool before = settings.GetBool("Rhino.Splash.ShowCards", true);
        s.Run("SplashCards ShowCards \"\"");
        Assert.Equal(!before, settings.GetBool("Rhino.Splash.ShowCards", true));
        s.Run("SplashCards ShowCards \"\"");
        Assert.Equal(before, settings.GetBool("Rhino.Splash.ShowCards", true));

        // The option's value lands in a static property, read straight back after each run.
        s.Run("TestRtfApplyModes RtfFontApplyMode=AllText \"\"");
        Assert.Equal(Rhino.UI.ViewModels.RtfFontApplyModes.AllText, Rhino.UI.ViewModels.AnnotationViewModel.RtfFontApplyMode);
        s.Run("TestRtfApplyModes RtfFontApplyMode=Selection \"\"");
        Assert.Equal(Rhino.UI.ViewModels.RtfFontApplyModes.Selection, Rhino.UI.ViewModels.AnnotationViewModel.RtfFontApplyMode);
      }
    }

    [Fact]
    public void PropertiesGridShowsAndEditsTheSelectedObject()
    {
      using (var s = new CommandsTests.Session())
      {
        var id = s.Doc.Objects.AddPoint(new Point3d(1, 2, 3));
        var obj = s.Doc.Objects.FindId(id);
        // The first run adds the grid and the run in finally removes it, which the empty check at
        // the end confirms.
        s.Run("TestGridControlCS");
        try
        {
          var grid = Assert.Single(s.Doc.ViewUserInterface.OfType<Rhino.UI.UserInterfaceGrid>());
          // The grid stays hidden until an object is selected.
          Assert.False(grid.Visible);
          obj.Select(true);
          Assert.True(grid.Visible);
          // PerformDraw refreshes the grid's children before their labels are read.
          grid.PerformDraw(null);
          var labels = Enumerable.Range(0, grid.ChildCount).Select(grid.Child).OfType<Rhino.UI.UserInterfaceLabel>().Select(l => l.Text).ToArray();
          Assert.Contains(obj.ShortDescription(false), labels);
          Assert.Contains(s.Doc.Layers[obj.Attributes.LayerIndex].Name, labels);

          // The name box renames the object; the check box takes the colour from the layer.
          Enumerable.Range(0, grid.ChildCount).Select(grid.Child).OfType<Rhino.UI.UserInterfaceTextBox>().Single().PerformTextEntry("  Apex ");
          // The typed text is trimmed, "  Apex " becoming "Apex".
          Assert.Equal("Apex", s.Doc.Objects.FindId(id).Attributes.Name);
          // The grid is drawn again so its check box matches the renamed object.
          grid.PerformDraw(null);
          var byLayer = Enumerable.Range(0, grid.ChildCount).Select(grid.Child).OfType<Rhino.UI.UserInterfaceCheckBox>().Single();
          bool wasByLayer = byLayer.CheckState == Rhino.UI.UserInterfaceCheckState.Checked;
          byLayer.PerformClick(Rhino.UI.MouseButton.Left);
          // The click flips the colour source: checked (by layer) turns into ColorFromObject,
          // unchecked into ColorFromLayer.
          Assert.Equal(wasByLayer ? ObjectColorSource.ColorFromObject : ObjectColorSource.ColorFromLayer, s.Doc.Objects.FindId(id).Attributes.ColorSource);
        }
        finally { s.Run("TestGridControlCS"); }
        Assert.Empty(s.Doc.ViewUserInterface);
      }
    }

    [Fact]
    public void RadioButtonsOfOneGroupTurnEachOtherOff()
    {
      using (var s = new CommandsTests.Session())
      {
        s.Run("TestRadioButtonControl");
        var grid = Assert.Single(s.Doc.ViewUserInterface.OfType<Rhino.UI.UserInterfaceGrid>());
        var buttons = Enumerable.Range(0, grid.ChildCount).Select(grid.Child).OfType<Rhino.UI.UserInterfaceRadioButton>().ToArray();
        // Six buttons sit in the grid with the first checked.
        Assert.Equal(6, buttons.Length);
        Assert.True(buttons[0].Checked);
        buttons[1].PerformClick(Rhino.UI.MouseButton.Left);
        buttons[4].PerformClick(Rhino.UI.MouseButton.Left);
        // Clicking 1 and then 4 leaves both on and turns 0 off, so 1 and 4 are not in the same
        // group.
        Assert.Equal(new[] { false, true, false, false, true, false }, buttons.Select(b => b.Checked).ToArray());
        Assert.Contains("Units: Millimeters is off", s.Text);
        Assert.Contains("Units: Centimeters is on", s.Text);
        // The two buttons placed on their own form a group of their own.
        var hands = s.Doc.ViewUserInterface.OfType<Rhino.UI.UserInterfaceRadioButton>().ToArray();
        hands[0].PerformClick(Rhino.UI.MouseButton.Left);
        hands[1].PerformClick(Rhino.UI.MouseButton.Left);
        Assert.False(hands[0].Checked);
        Assert.True(buttons[1].Checked);
        s.Run("TestRadioButtonControl");
        Assert.Empty(s.Doc.ViewUserInterface);
      }
    }

    [Fact]
    public void CurveBooleanUnionMapsEveryInputToItsOutline()
    {
      using (var s = new CommandsTests.Session())
      {
        // The hyphen runs the scripted form; every case it prints must pass.
        s.Run("-TestBillCurveBooleanUnionIndexMap");
        Assert.Contains("Two overlapping + one disjoint circle:", s.Text);
        Assert.Contains("TestBillCurveBooleanUnionIndexMap: ALL PASS", s.Text);
        Assert.DoesNotContain("-> FAIL", s.Text);
      }
    }

    [Fact]
    public void ClashFindsMeshesWithinTheDistance()
    {
      using (var s = new CommandsTests.Session())
      {
        // a and b are unit cubes with a gap of 1 along x. c overlaps a by half a unit on each
        // axis.
        var a = s.Doc.Objects.AddMesh(Mesh.CreateFromBox(new BoundingBox(new Point3d(0, 0, 0), new Point3d(1, 1, 1)), 1, 1, 1));
        var b = s.Doc.Objects.AddMesh(Mesh.CreateFromBox(new BoundingBox(new Point3d(2, 0, 0), new Point3d(3, 1, 1)), 1, 1, 1));
        var c = s.Doc.Objects.AddMesh(Mesh.CreateFromBox(new BoundingBox(new Point3d(0.5, 0.5, 0.5), new Point3d(1.5, 1.5, 1.5)), 1, 1, 1));
        // A distance of 0.9 is below the gap of 1 and finds nothing; 1.1 reaches across it and
        // finds one event.
        s.Run("TestClash " + a + " " + b + " 0.9");
        Assert.Contains("Found 0 clash events", s.Text);
        s.Run("TestClash " + a + " " + b + " 1.1");
        Assert.Contains("Found 1 clash events", s.Text);
        // Crossing meshes clash at any distance.
        s.Run("TestClash " + a + " " + c + " 0");
        // s.Text keeps the output of earlier runs, so after the third run two lines report one
        // event.
        Assert.Equal(2, s.Text.Split('\n').Count(l => l.Contains("Found 1 clash events")));
      }
    }

    [Fact]
    public void RebuildToMatchTemplateTakesTheTemplateStructureAndFollowsTheSource()
    {
      using (var s = new CommandsTests.Session())
      {
        // The template is a degree-3 curve with 6 control points along y = 5. The source is a
        // quarter arc of radius 4 from (4, 0) to (0, 4).
        var template = s.Doc.Objects.AddCurve(Curve.CreateControlPointCurve(Enumerable.Range(0, 6).Select(i => new Point3d(i, 5, 0)), 3));
        var source = s.Doc.Objects.AddCurve(new Arc(Plane.WorldXY, 4, Math.PI / 2).ToNurbsCurve());
        s.Run("TestRebuildToMatchTemplate " + template + " " + source);
        Assert.Matches(@"Max deviation from source = 0\.0\d*\.", s.Text);
        var rebuilt = (NurbsCurve)s.Doc.Objects.OfType<CurveObject>().Last().CurveGeometry;
        // The rebuilt curve takes the template's degree and point count, keeps the source's ends,
        // and its mid-domain point lies about 4 from the origin (2 decimals).
        Assert.Equal(3, rebuilt.Degree);
        Assert.Equal(6, rebuilt.Points.Count);
        Assert.Equal(0, rebuilt.PointAtStart.DistanceTo(new Point3d(4, 0, 0)), 9);
        Assert.Equal(0, rebuilt.PointAtEnd.DistanceTo(new Point3d(0, 4, 0)), 9);
        Assert.Equal(4, rebuilt.PointAt(rebuilt.Domain.Mid).DistanceTo(Point3d.Origin), 2);
      }
    }

    [Fact]
    public void RenderSettingsSettersReachTheDocumentOnlyThroughTheCopy()
    {
      using (var s = new CommandsTests.Session())
      {
        // before is read ahead of the run. After it, a newly read object carries the changes while
        // before still has altitude 0, so the setters reach the document only through the object
        // the command assigns back.
        var before = s.Doc.RenderSettings;
        // The reflection override is read first so the check can expect it flipped.
        bool reflection = before.RenderEnvironmentOverride(Rhino.Render.RenderSettings.EnvironmentUsage.Reflection);
        s.Run("TestDocRsSetters");
        var rs = s.Doc.RenderSettings;
        Assert.NotSame(before, rs);
        Assert.Equal(77.3, rs.GroundPlane.Altitude);
        Assert.Equal(0.0, before.GroundPlane.Altitude);
        Assert.Equal(!reflection, rs.RenderEnvironmentOverride(Rhino.Render.RenderSettings.EnvironmentUsage.Reflection));
        Assert.Equal(Rhino.Render.RenderChannels.Modes.Custom, rs.RenderChannels.Mode);
        Assert.Equal(new[] { Rhino.Render.RenderWindow.ChannelId(Rhino.Render.RenderWindow.StandardChannels.NormalMapTangent) }, rs.RenderChannels.CustomList);
        Assert.Equal(Rhino.Render.Sun.Accuracies.Maximum, rs.Sun.Accuracy);
        Assert.Equal(61.0, rs.Sun.Latitude);
        Assert.True(rs.Sun.Enabled);
      }
    }

    [Fact]
    public void TestCommandsToggleDailyBuildsAndExceptionReports()
    {
      using (var s = new CommandsTests.Session())
      {
        // Two runs flip the download setting and then flip it back.
        bool before = Rhino.Runtime.HostUtils.DailyBuildDownloadsEnabled;
        s.Run("TestEnableDailyBuilds");
        Assert.Equal(!before, Rhino.Runtime.HostUtils.DailyBuildDownloadsEnabled);
        s.Run("TestEnableDailyBuilds");

        // While enabled, a reported exception is shown in a message box.
        string shown = null;
        // The handler keeps the text of whatever is shown, so a null text means no message box
        // appeared.
        EventHandler<Eto.Headless.ShowingEventArgs> showing = (o, e) => shown = e.Text;
        Eto.Headless.HeadlessPlatform.Showing += showing;
        try
        {
          // The first run turns reporting on and the report shows its message "boom". The second
          // run turns it off and the next report shows nothing.
          s.Run("TestExceptionReport");
          Rhino.Runtime.HostUtils.ExceptionReport("probe", new InvalidOperationException("boom"));
          Assert.Equal("boom", shown);
          s.Run("TestExceptionReport");
          shown = null;
          Rhino.Runtime.HostUtils.ExceptionReport("probe", new InvalidOperationException("again"));
          Assert.Null(shown);
        }
        finally { Eto.Headless.HeadlessPlatform.Showing -= showing; }
      }
    }

    [Fact]
    public void ClearPerFaceColorsClearsEveryFaceOfTheBrep()
    {
      using (var s = new CommandsTests.Session())
      {
        var id = s.Doc.Objects.AddBrep(Brep.CreateFromBox(new BoundingBox(new Point3d(0, 0, 0), new Point3d(1, 1, 1))));
        var brep = ((BrepObject)s.Doc.Objects.FindId(id)).BrepGeometry;
        // Faces 0 and 3 get colours before the run; after it, every face of the re-read brep must
        // have an empty colour.
        brep.Faces[0].PerFaceColor = System.Drawing.Color.Red;
        brep.Faces[3].PerFaceColor = System.Drawing.Color.Blue;
        s.Run("TestClearPerFaceColors " + id);
        brep = ((BrepObject)s.Doc.Objects.FindId(id)).BrepGeometry;
        Assert.All(brep.Faces, f => Assert.True(f.PerFaceColor.IsEmpty));
        Assert.Contains("Command TestClearPerFaceColors: Success", s.Text);
      }
    }

    [Fact]
    public void PlanarDifferenceCutsTheSecondSquareOutOfTheFirst()
    {
      using (var s = new CommandsTests.Session())
      {
        // Builds a 2 × 2 planar square with its lower corner at (x, y), using tolerance 0.001, and
        // adds it as a brep.
        System.Func<double, double, System.Guid> square = (x, y) => s.Doc.Objects.AddBrep(Brep.CreatePlanarBreps(new Polyline(new[] {
          new Point3d(x, y, 0), new Point3d(x + 2, y, 0), new Point3d(x + 2, y + 2, 0), new Point3d(x, y + 2, 0), new Point3d(x, y, 0) }).ToPolylineCurve(), 0.001)[0]);
        // a covers 0..2 and b covers 1..3, so they overlap in a 1 × 1 square. The rest has area 4
        // − 1 = 3 and keeps a's box from (0, 0) to (2, 2).
        var a = square(0, 0); var b = square(1, 1);
        s.Run("PlanarDifference " + a + " " + b);
        // Both inputs are replaced by the L-shaped rest of the first square.
        var rest = Assert.Single(s.Doc.Objects).Geometry as Brep;
        Assert.Equal(3.0, rest.GetArea(), 6);
        Assert.Equal(new Point3d(0, 0, 0), rest.GetBoundingBox(true).Min);
        Assert.Equal(new Point3d(2, 2, 0), rest.GetBoundingBox(true).Max);
      }
    }
    [Fact]
    public void CustomGripsPlumbingPassesEveryCheck()
    {
      using (var s = new CommandsTests.Session())
      {
        // The 41 is the count the command prints, so a change in its checks changes this line.
        s.Run("TestCustomGripsPlumbing");
        Assert.Contains("TestCustomGripsPlumbing: all 41 checks passed", s.Text);
        Assert.DoesNotContain("FAIL", s.Text);
        // Its test objects are deleted again.
        Assert.Empty(s.Doc.Objects);
      }
    }

    [Fact]
    public void CustomGripsShowLeavesASurfaceAndACurveWithTheirOwnGrips()
    {
      using (var s = new CommandsTests.Session())
      {
        s.Run("TestCustomGripsShow");
        Assert.Contains("Command TestCustomGripsShow: Success", s.Text);
        var brep = s.Doc.Objects.OfType<BrepObject>().Single();
        var curve = s.Doc.Objects.OfType<CurveObject>().Single();
        var surfaceGrips = brep.GetGrips();
        // The surface's 16 grips form a 4 × 4 grid. Index 5 is row 1, column 1 (1·4 + 1), and its
        // neighbour one step along the first direction is 2·4 + 1 = 9.
        Assert.Equal(16, surfaceGrips.Length);
        Assert.All(surfaceGrips, g => Assert.IsAssignableFrom<Rhino.DocObjects.Custom.CustomGripObject>(g));
        // Grip 5 is control point (1,1) of the raised 4x4 patch: 0.6 * -0.5 * -0.5.
        Assert.Equal(new Point3d(1, 1, 0.15), surfaceGrips[5].CurrentLocation);
        Assert.Equal(9, surfaceGrips[5].NeighborGrip(1, 0, 0, false).Index);
        // The curve carries its own 4 grips.
        Assert.Equal(4, curve.GetGrips().Length);
      }
    }
    [Fact]
    public void BboxOverrideAddsACustomCurveWhoseBoxGrowsTheExtents()
    {
      using (var s = new CommandsTests.Session())
      {
        var id = s.Doc.Objects.AddLine(new Point3d(0, 0, 0), new Point3d(10, 0, 0));
        s.Run("TestBboxOverride " + id);
        var custom = s.Doc.Objects.OfType<Commands.Commands.Developer.MyCurveObject>().Single();
        Assert.Equal(10.0, custom.CurveGeometry.GetLength(), 9);
        // A tenth of the length is added at each end along x; the flat axes get nothing.
        var bb = s.Doc.Objects.BoundingBox;
        Assert.Equal(new Point3d(-1, 0, 0), bb.Min);
        Assert.Equal(new Point3d(11, 0, 0), bb.Max);
      }
    }
    [Fact]
    public void BrepBooleanDemoNamesEachResultsInputsAndAddsTheSurvivors()
    {
      using (var s = new CommandsTests.Session())
      {
        // Each expected line names how the command classed one input or result in its printed
        // table.
        s.Run("TestBrepBooleanDemo");
        Assert.Contains("Unchanged  Untouched     no cutter reached it", s.Text);
        Assert.Contains("Modified   Notched       cut by cutter 0", s.Text);
        Assert.Contains("consumed   Swallowed  (named by no result)", s.Text);
        Assert.Contains("Modified   built from input(s) 0,1  (merged)", s.Text);
        // The notched box lost the quarter the cutter overlapped.
        var notched = s.Doc.Objects.Single(o => o.Attributes.Name == "Notched (Modified)").Geometry as Brep;
        Assert.Equal(7.0, notched.GetVolume(), 6);
        // Only two objects remain, the survivors the command adds.
        Assert.Equal(2, s.Doc.Objects.Count());
      }
    }

    [Fact]
    public void BooleanUnionKeepsTheFarShellOfATwoShellInput()
    {
      using (var s = new CommandsTests.Session())
      {
        s.Run("TestBooleanUnionDropsShell");
        // The command reports two breps; their volumes, rounded to 6 places and sorted, must be 1
        // and 1.5.
        Assert.Contains("result: 2 brep(s)", s.Text);
        Assert.Contains("far shell survived", s.Text);
        var volumes = s.Doc.Objects.Select(o => ((Brep)o.Geometry).GetVolume()).OrderBy(v => v).ToArray();
        Assert.Equal(new[] { 1.0, 1.5 }, volumes.Select(v => Math.Round(v, 6)));
      }
    }

    [Fact]
    public void BooleanSplitCutsTheBarIntoThreePieces()
    {
      using (var s = new CommandsTests.Session())
      {
        s.Run("TestBooleanSplitManyOutputs");
        Assert.Contains("1 input bar -> 3 output brep(s)", s.Text);
        // Each piece's x span is sorted by its start, so the cuts must fall at x = 4 and x = 6 on
        // a bar from 0 to 10.
        var spans = s.Doc.Objects.Select(o => o.Geometry.GetBoundingBox(true)).Select(b => (b.Min.X, b.Max.X)).OrderBy(x => x.Item1).ToArray();
        Assert.Equal(new[] { (0.0, 4.0), (4.0, 6.0), (6.0, 10.0) }, spans);
      }
    }
    [Fact]
    public void DecalsAreAddedMovedAndReportedOnTheObject()
    {
      using (var s = new CommandsTests.Session())
      {
        // A unit box to carry the decal.
        var id = s.Doc.Objects.AddBrep(Brep.CreateFromBox(new BoundingBox(0, 0, 0, 1, 1, 1)));
        s.Run("TestDecals " + id);
        var decal = s.Doc.Objects.FindId(id).Attributes.Decals.Single();
        Assert.Equal(Rhino.Render.DecalMapping.Planar, decal.Mapping);
        // The decal shows the wood texture the command added to the document.
        var wood = s.Doc.RenderTextures.Single();
        Assert.Equal(Rhino.Render.ContentUuids.WoodTextureType, wood.TypeId);
        Assert.Equal(wood.Id, decal.TextureInstanceId);
        // The CRC is kept so the check after the move can show that it changed.
        uint crc = decal.CRC;
        // Each decal moves one unit along x; the textures are added beside.
        s.Run("TestDecalsDotNet " + id);
        var moved = s.Doc.Objects.FindId(id).Attributes.Decals.Single();
        Assert.Equal(new Point3d(1, 0, 0), moved.Origin);
        // The wood texture plus two more added by the second command make three.
        Assert.Equal(3, s.Doc.RenderTextures.Count());
        Assert.NotEqual(crc, moved.CRC);
        s.Run("TestDecalOwnership " + id);
        // The ownership report must print the moved decal's new CRC, its mapping and its origin.
        Assert.Contains("CRC:        " + moved.CRC, s.Text);
        Assert.Contains("Mapping:    Planar", s.Text);
        Assert.Contains("Origin:     1,0,0", s.Text);
      }
    }
    [Fact]
    public void PurgeStatisticsCountsEachTableAndKeepsWhatIsInUse()
    {
      using (var s = new CommandsTests.Session())
      {
        // A layer holding a point, so that every purge must keep both the layer and the point.
        int used = s.Doc.Layers.Add("Kept", System.Drawing.Color.Blue);
        s.Doc.Objects.AddPoint(new Point3d(1, 2, 3), new ObjectAttributes { LayerIndex = used });
        s.Run("TestBillPurgeStatistics");
        Assert.Contains("TestBillPurgeStatistics: ALL PASS", s.Text);
        // "FAILED" is removed first, so only a bare "FAIL" marker fails the test.
        Assert.DoesNotContain("FAIL", s.Text.Replace("FAILED", ""));
        // The layer holding a point is in use, so every purge left it.
        Assert.Equal("Kept", s.Doc.Layers.FindIndex(used).Name);
        Assert.False(s.Doc.Layers.FindIndex(used).IsDeleted);
        Assert.Single(s.Doc.Objects);
      }
    }
    [Fact]
    public void Test76450ImportsTheMaterialFileOntoLayersOneAndTwo()
    {
      // The command reads its material from a fixed path (relative here, as it names a drive).
      const string path = "C:/Users/sampleuser/Desktop/Things/Aurelia.rmtl";
      using (var s = new CommandsTests.Session())
      {
        s.Doc.Layers.Add("One", System.Drawing.Color.Red);
        s.Doc.Layers.Add("Two", System.Drawing.Color.Green);
        if (System.IO.File.Exists(path)) System.IO.File.Delete(path);
        // With no file at the path, the command must fail and add no render material.
        s.Run("Test76450");
        Assert.Contains("Command Test76450: Failure", s.Text);
        Assert.Empty(s.Doc.RenderMaterials);
        var saved = Rhino.Render.RenderMaterial.CreateBasicMaterial(new Material { Name = "Aurelia" });
        System.IO.Directory.CreateDirectory(System.IO.Path.GetDirectoryName(path));
        try
        {
          // NeverEmbed saves the material without embedded files before the second run.
          Assert.True(saved.SaveToFile(path, Rhino.Render.RenderContent.EmbedFilesChoice.NeverEmbed));
          s.Run("Test76450");
          Assert.Contains("Command Test76450: Success", s.Text);
          var imported = s.Doc.RenderMaterials.Single();
          Assert.Equal("Aurelia", imported.Name);
          // The layers with index 1 and 2 must each get a document material whose render material
          // instance is the imported one.
          foreach (var i in new[] { 1, 2 })
            Assert.Equal(imported.Id, s.Doc.Materials[s.Doc.Layers.FindIndex(i).RenderMaterialIndex].RenderMaterialInstanceId);
        }
        finally { System.IO.Directory.Delete("C:", true); }
      }
    }
    [Fact]
    public void SelMirroredBlocksSelectsOnlyTheMirroredInstances()
    {
      using (var s = new CommandsTests.Session())
      {
        // One "Part" definition placed three ways: moved, mirrored in the YZ plane, and turned
        // 180° about z.
        int idef = s.Doc.InstanceDefinitions.Add("Part", "", Point3d.Origin, new GeometryBase[] { new Circle(1).ToNurbsCurve() });
        var plain = s.Doc.Objects.AddInstanceObject(idef, Transform.Translation(5, 0, 0));
        var mirrored = s.Doc.Objects.AddInstanceObject(idef, Transform.Mirror(Plane.WorldYZ));
        // A rotation keeps handedness, so it is not a mirror.
        var turned = s.Doc.Objects.AddInstanceObject(idef, Transform.Rotation(Math.PI, Vector3d.ZAxis, Point3d.Origin));
        s.Run("SelMirroredBlocks");
        Assert.Contains("1 mirrored blocks selected.", s.Text);
        // Only the mirrored instance may be selected; the moved and turned ones keep their
        // handedness.
        Assert.Equal(new[] { mirrored }, s.Doc.Objects.GetSelectedObjects(false, false).Select(o => o.Id).ToArray());
      }
    }
    [Fact]
    public void HeadlessEventWatcherSeesHeadlessDocumentsOnlyWhenAsked()
    {
      using (var s = new CommandsTests.Session())
      {
        // OpenDocuments(true) counts headless documents too, so the count after the run shows that
        // the document the command made is gone.
        int before = RhinoDoc.OpenDocuments(true).Length;
        s.Run("TestHeadlessEventWatcher");
        Assert.Contains("TestHeadlessEventWatcher: ALL PASS", s.Text);
        Assert.DoesNotContain("-> FAIL", s.Text);
        // The headless document it made closed when disposed.
        Assert.Equal(before, RhinoDoc.OpenDocuments(true).Length);
      }
    }
    [Fact]
    public void TestAndy2LeavesTheUndisposedHalfOfItsProvidersRegistered()
    {
      using (var s = new CommandsTests.Session())
      {
        // Reads the non-public static Registered property by reflection; count returns the length
        // of the array it holds.
        var registered = typeof(Rhino.Render.CustomRenderMeshes.RenderMeshProvider).GetProperty("Registered", System.Reflection.BindingFlags.NonPublic | System.Reflection.BindingFlags.Static);
        System.Func<int> count = () => ((Array)registered.GetValue(null)).Length;
        // The count is taken before the run, so the check afterwards measures only the providers
        // the command left registered.
        int before = count();
        s.Run("TestAndy2");
        Assert.Contains("Command TestAndy2: Success", s.Text);
        // Of each pair the first is disposed right after registering; the second stays.
        Assert.Equal(before + 100, count());
      }
    }
    [Fact]
    public void ScriptEditorNativePopupsSwitchesAreSetFromThePrompt()
    {
      using (var s = new CommandsTests.Session())
      {
        try
        {
          // Options are typed on the command line, and Statistics adds the line listing the native
          // popups opened.
          s.Run("TestScriptEditorNativePopups CsPopups=Monaco Signature=Below Statistics \"\"");
          Assert.Contains("Command TestScriptEditorNativePopups: Success", s.Text);
          Assert.Contains("Native popups opened:", s.Text);
          // After the run, C# popups and detailed C# docs are off, while signature help below the
          // line and Python popups are on.
          Assert.False(Ed.Eto.Ed.NativePopupsCSharp);
          Assert.False(Rhino.Runtime.Code.RhinoCode.DetailedEditorDocsCSharp);
          Assert.True(Ed.Eto.Ed.NativePopupsSignatureBelow);
          Assert.True(Ed.Eto.Ed.NativePopupsPython);
          Assert.Contains("C# popups: monaco, signature help: below the line", s.Text);
        }
        finally
        {
          // The finally block restores the two static switches, so later tests start with C#
          // popups on and signature help not below.
          Ed.Eto.Ed.NativePopupsCSharp = true;
          Ed.Eto.Ed.NativePopupsSignatureBelow = false;
        }
      }
    }

  }
}
