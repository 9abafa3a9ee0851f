using System;
using System.Diagnostics;
using System.IO;
using System.Linq;
using Rhino.DocObjects;
using Rhino.Geometry;
using Xunit;

namespace Tests
{
  /// <summary>The surface fillet commands of part 003 between a floor and a wall meeting along the y axis.</summary>
  [Collection("Host commands")]
  public class CommandsFilletTests
  {
    static void AddFloorAndWall(CommandsTests.Session s)
    {
      var floor = Brep.CreateFromCornerPoints(new Point3d(0, 0, 0), new Point3d(10, 0, 0), new Point3d(10, 10, 0), new Point3d(0, 10, 0), 0.001);
      var wall = Brep.CreateFromCornerPoints(new Point3d(0, 0, 0), new Point3d(0, 10, 0), new Point3d(0, 10, 10), new Point3d(0, 0, 10), 0.001);
      s.Doc.Objects.AddBrep(floor, new ObjectAttributes { Name = "floor" });
      s.Doc.Objects.AddBrep(wall, new ObjectAttributes { Name = "wall" });
    }

    static Point3d[] Corners(Brep brep) => brep.DuplicateVertices();
    static bool OnFloor(Brep brep) => Corners(brep).All(p => Math.Abs(p.Z) < 1e-9);
    static bool OnWall(Brep brep) => Corners(brep).All(p => Math.Abs(p.X) < 1e-9);

    [Fact]
    public void FilletSrfAddsTheArcSurfaceAndTrimsBothSurfacesBackToIt()
    {
      using (var s = new CommandsTests.Session())
      {
        AddFloorAndWall(s);
        // The dialog opens; the empty item accepts it.
        s.Run("FilletSrf 2 floor wall \"\"");

        var breps = s.Doc.Objects.Select(o => (Brep)o.Geometry).ToList();
        Assert.Equal(3, breps.Count);
        // The fillet: every corner lies on the ball's path, 2 from the line (2, y, 2).
        var fillet = breps.Single(b => !OnFloor(b) && !OnWall(b));
        Assert.All(Corners(fillet), p => Assert.Equal(2, new Point3d(2, p.Y, 2).DistanceTo(p), 6));
        Assert.Equal(0, Corners(fillet).Min(p => p.Y), 6);
        Assert.Equal(10, Corners(fillet).Max(p => p.Y), 6);
        // The floor starts and the wall ends where the fillet touches them.
        var floor = breps.Single(OnFloor);
        var wall = breps.Single(OnWall);
        Assert.Equal(2, Corners(floor).Min(p => p.X), 6);
        Assert.Equal(2, Corners(wall).Min(p => p.Z), 6);
      }
    }

    [Fact]
    public void FilletSrfRecordedWithHistoryFollowsTheWallWhenTheWallMoves()
    {
      using (var s = new CommandsTests.Session())
      {
        // The floor lies on the side the wall moves to.
        var floor = Brep.CreateFromCornerPoints(new Point3d(-10, 0, 0), new Point3d(0, 0, 0), new Point3d(0, 10, 0), new Point3d(-10, 10, 0), 0.001);
        var wall = Brep.CreateFromCornerPoints(new Point3d(0, 0, 0), new Point3d(0, 10, 0), new Point3d(0, 10, 10), new Point3d(0, 0, 10), 0.001);
        s.Doc.Objects.AddBrep(floor, new ObjectAttributes { Name = "floor" });
        var wallId = s.Doc.Objects.AddBrep(wall, new ObjectAttributes { Name = "wall" });
        try
        {
          s.Run("History Record=Yes \"\"");
          // History is recorded for untrimmed fillets.
          s.Run("-FilletSrf Trim=No 2 floor wall");
          var fillet = s.Doc.Objects.Single(o => o.Name == null);
          Assert.True(fillet.HasHistoryRecord());
          Assert.All(Corners((Brep)fillet.Geometry), p => Assert.Equal(2, new Point3d(-2, p.Y, 2).DistanceTo(p), 6));

          s.Doc.Objects.Transform(wallId, Transform.Translation(-4, 0, 0), true);

          // Replayed: the ball now rolls about (-6, y, 2), and the fillet keeps its record for the next change.
          var moved = s.Doc.Objects.FindId(fillet.Id);
          Assert.All(Corners((Brep)moved.Geometry), p => Assert.Equal(2, new Point3d(-6, p.Y, 2).DistanceTo(p), 6));
          Assert.True(moved.HasHistoryRecord());
          // Moved itself, the fillet is no longer what its inputs make: its record goes.
          s.Doc.Objects.Transform(fillet.Id, Transform.Translation(0, 0, 1), true);
          Assert.False(s.Doc.Objects.FindId(fillet.Id).HasHistoryRecord());
        }
        finally
        {
          Rhino.ApplicationSettings.HistorySettings.RecordingEnabled = false;
          global::Commands.CommandsPlugIn.Instance.Settings.AddChild("FilletSrf").SetBool("Trim", true);
        }
      }
    }

    [Fact]
    public void FilletSrfWithARadiusTooLargeForTheSurfacesFailsAndLeavesThemAlone()
    {
      using (var s = new CommandsTests.Session())
      {
        AddFloorAndWall(s);
        var before = s.Doc.Objects.Select(o => o.Id).ToList();
        s.Run("-FilletSrf 12 floor wall");

        Assert.Contains("Fillet failed at the current radius.", s.Text);
        Assert.Equal(before, s.Doc.Objects.Select(o => o.Id).ToList());
      }
    }

    /// <summary>Starts the host (with the plug-ins beside it) with its own data folder, types the lines, and gives what it printed.</summary>
    static string RunHost(string data, params string[] lines)
    {
      var info = new ProcessStartInfo("mono", "\"" + typeof(Host.CommandRegistry).Assembly.Location + "\"")
      {
        UseShellExecute = false, RedirectStandardInput = true, RedirectStandardOutput = true
      };
      info.EnvironmentVariables["HOME"] = data;
      info.EnvironmentVariables["XDG_CONFIG_HOME"] = data;
      info.EnvironmentVariables.Remove("DISPLAY");
      using (var p = Process.Start(info))
      {
        foreach (var line in lines) p.StandardInput.WriteLine(line);
        p.StandardInput.Close();
        var output = p.StandardOutput.ReadToEnd();
        p.WaitForExit();
        return output;
      }
    }

    [Fact]
    public void FilletSrfRadiusLastsWhenTheHostExitsAndStartsAgain()
    {
      var data = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), "host_data_" + Guid.NewGuid().ToString("N"))).FullName;
      try
      {
        // The radius typed at the first prompt; the pick is left with Enter, then the host exits.
        Assert.Contains("Radius=2.5", RunHost(data, "-FilletSrf 2.5 \"\"", "Exit"));
        var next = RunHost(data, "-FilletSrf \"\"", "Exit");
        Assert.Contains("Select first surface to fillet ( Radius=2.5 ", next);
      }
      finally { Directory.Delete(data, true); }
    }

    [Fact]
    public void BangTypedWhileFilletSrfWaitsCancelsItThenRunsTheRestOfTheLine()
    {
      using (var s = new CommandsTests.Session())
      {
        AddFloorAndWall(s);
        // The line typed at FilletSrf's first prompt.
        Console.SetIn(new StringReader("! _-Polygon 0,0,0 5,0,0\n"));
        s.Run("-FilletSrf");

        Assert.DoesNotContain("Unknown command option or value", s.Text);
        var cancelled = s.Text.IndexOf("Command FilletSrf: Cancel", StringComparison.Ordinal);
        Assert.InRange(cancelled, 0, s.Text.IndexOf("Command Polygon: Success", StringComparison.Ordinal));
        var polygon = (Curve)s.Doc.Objects.Single(o => o.Name == null).Geometry;
        Assert.True(polygon.TryGetPolyline(out Polyline corners) && corners.IsClosed);
        Assert.All(corners, p => Assert.Equal(5, p.DistanceTo(Point3d.Origin), 6));
        Assert.Equal(2, s.Doc.Objects.Count(o => o.Geometry is Brep));
      }
    }

    [Fact]
    public void FilletSrfToRailRollsFromTheRailOnTheFloorToTheWall()
    {
      using (var s = new CommandsTests.Session())
      {
        AddFloorAndWall(s);
        s.Doc.Objects.AddCurve(new LineCurve(new Point3d(3, -1, 0), new Point3d(3, 11, 0)), new ObjectAttributes { Name = "rail" });
        // The rail pick ends with an empty item; then the floor holding it and the wall.
        s.Run("-FilletSrfToRail rail \"\" floor wall");

        var breps = s.Doc.Objects.Select(o => o.Geometry).OfType<Brep>().ToList();
        Assert.Equal(3, breps.Count);
        // The rail is 3 from the wall: the arc of radius 3 about (3, y, 3) meets the wall at z = 3.
        var fillet = breps.Single(b => !OnFloor(b) && !OnWall(b));
        Assert.All(Corners(fillet), p => Assert.Equal(3, new Point3d(3, p.Y, 3).DistanceTo(p), 6));
        Assert.Equal(3, Corners(breps.Single(OnFloor)).Min(p => p.X), 6);
        Assert.Equal(3, Corners(breps.Single(OnWall)).Min(p => p.Z), 6);
      }
    }

    [Fact]
    public void TestWireCutSDKCSCutsTheBlockInEveryCaseAndRefusesTheBadInput()
    {
      using (var s = new CommandsTests.Session())
      {
        s.Run("TestWireCutSDKCS");

        Assert.Contains("TestWireCutSDKCS: 10 passed, 0 failed", s.Text);
        // The notch stops at z = 9: its plug is the slab from 9 to 10 on the side x > 10 of the line.
        var plug = s.Doc.Objects.Select(o => (Brep)o.Geometry).Single(b => Corners(b).All(p => p.X >= 190 - 1e-9 && p.Y >= 30 - 1e-9));
        Assert.Equal(10 * 20 * 1, plug.GetVolume(), 6);
      }
    }

    [Fact]
    public void FilletSettingsTakeRailDegreeFiveAndThreeAndRecalculate()
    {
      var vm = new global::Commands.Commands.SurfaceFillets.SurfaceFilletViewModel(0, 0, 0, 3, 3, true, false, true, false, false);
      int recalcs = 0;
      vm.OnRecalcNeeded += (sender, e) => recalcs++;
      vm.RailDegree = 5;
      Assert.Equal(5, vm.RailDegree);
      vm.RailDegree = 3;
      Assert.Equal(3, vm.RailDegree);
      Assert.Equal(2, recalcs);
    }

    [Fact]
    public void ChamferSrfJoinsTheTwoSetBackLinesWithAFlatStrip()
    {
      using (var s = new CommandsTests.Session())
      {
        AddFloorAndWall(s);
        // The typed number is the first distance; the second is asked for next.
        s.Run("-ChamferSrf 1 3 floor wall");

        var breps = s.Doc.Objects.Select(o => (Brep)o.Geometry).ToList();
        Assert.Equal(3, breps.Count);
        var chamfer = breps.Single(b => !OnFloor(b) && !OnWall(b));
        var xs = Corners(chamfer).Select(p => Math.Round(p.X, 6)).Distinct().OrderBy(x => x).ToArray();
        var zs = Corners(chamfer).Select(p => Math.Round(p.Z, 6)).Distinct().OrderBy(z => z).ToArray();
        Assert.Equal(new[] { 0.0, 1.0 }, xs);
        Assert.Equal(new[] { 0.0, 3.0 }, zs);
      }
    }
  }
}
