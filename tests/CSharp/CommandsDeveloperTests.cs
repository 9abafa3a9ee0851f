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
    static Guid AddPoint(RhinoDoc doc, double x, double y) { return doc.Objects.AddPoint(new Point3d(x, y, 0)); }

    [Fact]
    public void DeveloperDefaultLightIsNoTableEntry()
    {
      using (var s = new CommandsTests.Session())
      {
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
        var lines = s.Text.Split('\n').Select(l => l.Trim()).Where(l => l.Contains("/packages/8.0/")).ToArray();
        Assert.Equal(new[] { "abc/1.0.0", "def/1.0.0/net8.0", "ghi/1.0.0" }, lines.Select(l => l.Substring(l.IndexOf("8.0/") + 4)).ToArray());
      }
    }

    [Fact]
    public void DeveloperToggleFlipsTheSettingAndBack()
    {
      using (var s = new CommandsTests.Session())
      {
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
        int idef = s.Doc.InstanceDefinitions.Add("Part", "", Point3d.Origin, new GeometryBase[] { new Circle(2).ToNurbsCurve() });
        var a = s.Doc.Objects.AddInstanceObject(idef, Transform.Identity);
        var b = s.Doc.Objects.AddInstanceObject(idef, Transform.Translation(10, 0, 0));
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
        var ids = new[] { AddPoint(s.Doc, 0, 0), AddPoint(s.Doc, 4, 0), AddPoint(s.Doc, 4, 4), AddPoint(s.Doc, 0, 4), AddPoint(s.Doc, 2, 2) };
        string picks = string.Join(" ", ids) + " \"\"";
        s.Run("TestQuasarenConvexHull2D " + picks);
        // The hull, and the same corners again from the returned indices.
        var curves = s.Doc.Objects.OfType<CurveObject>().Select(o => o.CurveGeometry).ToArray();
        Assert.Equal(2, curves.Length);
        Assert.True(curves[0].IsClosed);
        Assert.True(curves[0].TryGetPolyline(out var polyline));
        Assert.Equal(5, polyline.Count);
        Assert.DoesNotContain(new Point3d(2, 2, 0), polyline);
        Assert.True(curves[1].TryGetPolyline(out var corners));
        Assert.Equal(polyline.Take(4), corners);

        s.Run("TestQuasarenDotNet " + picks);
        var circle = s.Doc.Objects.OfType<CurveObject>().Select(o => o.CurveGeometry).Last();
        for (int i = 0; i < 8; i++)
          Assert.Equal(Math.Sqrt(8), circle.PointAt(circle.Domain.ParameterAt(i / 8.0)).DistanceTo(new Point3d(2, 2, 0)), 6);
        Assert.Equal(4, s.Doc.Objects.OfType<TextDotObject>().Count());
      }
    }

    [Fact]
    public void IntersectPlaneGeometryAddsTheCrossingPoints()
    {
      using (var s = new CommandsTests.Session())
      {
        var line = s.Doc.Objects.AddLine(new Point3d(-5, 1, 0), new Point3d(5, 1, 0));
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
        s.Run("TestGetViewports Top Nowhere Front \"\"");
        Assert.Contains("Unknown view: Nowhere", s.Text);
        Assert.Contains("\"Top\"", s.Text);
        Assert.Contains("\"Front\"", s.Text);
        Assert.Contains("Command TestGetViewports: Success", s.Text);
      }
    }

    [Fact]
    public void TestCommandsToggleDailyBuildsAndExceptionReports()
    {
      using (var s = new CommandsTests.Session())
      {
        bool before = Rhino.Runtime.HostUtils.DailyBuildDownloadsEnabled;
        s.Run("TestEnableDailyBuilds");
        Assert.Equal(!before, Rhino.Runtime.HostUtils.DailyBuildDownloadsEnabled);
        s.Run("TestEnableDailyBuilds");

        // While enabled, a reported exception is shown in a message box.
        string shown = null;
        EventHandler<Eto.Headless.ShowingEventArgs> showing = (o, e) => shown = e.Text;
        Eto.Headless.HeadlessPlatform.Showing += showing;
        try
        {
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
  }
}
