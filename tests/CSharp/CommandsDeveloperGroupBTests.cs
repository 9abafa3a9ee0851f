/*
 * Runs geometry and settings commands on points, curves, meshes and hatches built in the test,
 * then checks the results by measuring the geometry left in the document. Points adds each point
 * to the document and returns their ids plus Enter, so commands pick existing objects. Area sums
 * the triangle areas of mesh faces, which lets tests compare a mesh against a known region. Meshes
 * gathers every mesh in the document. Temp files and folders written for the corpus test are
 * deleted in a finally block.
 */
using System;
using System.IO;
using System.Linq;
using Rhino;
using Rhino.DocObjects;
using Rhino.Geometry;
using Xunit;

namespace Tests
{
  /// <summary>Developer and test commands of part 003 (enclosing triangles, planar meshes, convex hulls, integral curves, shrink wrap, the continuity corpus, gradient hatches, polar arrays, package manager switches), run from the host's command registry.</summary>
  [Collection("Host commands")]
  public class CommandsDeveloperGroupBTests
  {
    /// <summary>
    /// For example, two points give "id1 id2 \"\"", which picks both and then ends the selection.
    /// </summary>
    static string Points(CommandsTests.Session s, params Point3d[] points)
    {
      // The ids, then Enter to end the pick.
      return string.Join(" ", points.Select(p => s.Doc.Objects.AddPoint(p).ToString())) + " \"\"";
    }

    /// <summary>
    /// Splits each face along its A–C diagonal: triangle ABC, plus ACD for a quad. Each triangle
    /// counts half the length of the cross product of two edges, so a unit square quad gives 0.5 +
    /// 0.5 = 1.
    /// </summary>
    static double Area(Mesh mesh)
    {
      double area = 0;
      foreach (var f in mesh.Faces)
      {
        Point3d a = mesh.Vertices.Point3dAt(f.A), b = mesh.Vertices.Point3dAt(f.B), c = mesh.Vertices.Point3dAt(f.C);
        area += 0.5 * Vector3d.CrossProduct(b - a, c - a).Length;
        if (f.IsQuad) area += 0.5 * Vector3d.CrossProduct(c - a, mesh.Vertices.Point3dAt(f.D) - a).Length;
      }
      return area;
    }

    static Mesh[] Meshes(CommandsTests.Session s)
    {
      return s.Doc.Objects.Select(o => o.Geometry).OfType<Mesh>().ToArray();
    }

    [Fact]
    public void EnclosingTriangleOfASquareHasTwiceItsArea()
    {
      using (var s = new CommandsTests.Session())
      {
        // The fifth point lies inside the square, so the triangle must still be the one fitted
        // round the four corners.
        var square = new[] { new Point3d(0, 0, 0), new Point3d(1, 0, 0), new Point3d(1, 1, 0), new Point3d(0, 1, 0), new Point3d(0.5, 0.5, 0) };
        s.Run("TestQuasarenEnclosingTriangle " + Points(s, square));
        var outline = s.Doc.Objects.Select(o => o.Geometry).OfType<Curve>().Single();
        Assert.True(outline.TryGetPolyline(out Polyline triangle));
        // A closed triangle polyline has 4 points, the last repeating the first.
        Assert.Equal(4, triangle.Count);
        var t = new Triangle3d(triangle[0], triangle[1], triangle[2]);
        // The least triangle round a square has twice its area.
        Assert.Equal(2.0, t.Area, 3);
        // Only Outside fails, so points lying on the triangle's edges within 1e-6 are accepted.
        foreach (var p in square)
          Assert.NotEqual(PointContainment.Outside, outline.Contains(p, Plane.WorldXY, 1e-6));
      }
    }

    [Fact]
    public void EnclosingTriangleFailsOnPointsInALine()
    {
      using (var s = new CommandsTests.Session())
      {
        // Three collinear points enclose no area, so the command reports failure and adds no
        // curve.
        s.Run("TestQuasarenEnclosingTriangle " + Points(s, new Point3d(0, 0, 0), new Point3d(1, 1, 0), new Point3d(2, 2, 0)));
        Assert.Contains("TestQuasarenEnclosingTriangle: Failure", s.Text);
        Assert.Empty(s.Doc.Objects.Select(o => o.Geometry).OfType<Curve>());
      }
    }

    [Fact]
    public void PlanarMeshesFollowTheOutlineAndLeaveTheHoleOpen()
    {
      using (var s = new CommandsTests.Session())
      {
        // An L-shaped outline, typed point by point: the mesh covers 3 of its hull's 4 squares.
        s.Run("TestQuasarenMeshPolyline 0,0,0 2,0,0 2,1,0 1,1,0 1,2,0 0,2,0 Close");
        Assert.Equal(3.0, Area(Meshes(s).Single()), 6);

        // A 4 by 4 outline round a 2 by 2 hole.
        var outer = s.Doc.Objects.AddPolyline(new[] { new Point3d(0, 0, 0), new Point3d(4, 0, 0), new Point3d(4, 4, 0), new Point3d(0, 4, 0), new Point3d(0, 0, 0) });
        var hole = s.Doc.Objects.AddPolyline(new[] { new Point3d(1, 1, 0), new Point3d(3, 1, 0), new Point3d(3, 3, 0), new Point3d(1, 3, 0), new Point3d(1, 1, 0) });
        s.Run("TestQuasarenMeshPolylineEx2 " + outer + " " + hole + " \"\"");
        // Last() takes the mesh from the second command, as the L-shaped mesh is already in the
        // document.
        var ringed = Meshes(s).Last();
        // 16 for the outer square less 4 for the hole gives 12.
        Assert.Equal(12.0, Area(ringed), 6);
        // No face centroid may fall strictly inside the hole, where both coordinates would lie
        // between 1 and 3.
        Assert.DoesNotContain(ringed.Faces, f =>
        {
          var c = (ringed.Vertices.Point3dAt(f.A) + ringed.Vertices.Point3dAt(f.B) + ringed.Vertices.Point3dAt(f.C)) / 3;
          return c.X > 1 && c.X < 3 && c.Y > 1 && c.Y < 3;
        });
      }
    }

    [Fact]
    public void ConvexHull2DMeshesThePointsToTheirHull()
    {
      using (var s = new CommandsTests.Session())
      {
        // Four corners of a 2 by 2 square plus two inner points: the hull covers area 4, while all
        // 6 points stay as vertices.
        s.Run("TestQuasarenConvexHull2D2 " + Points(s, new Point3d(0, 0, 0), new Point3d(2, 0, 0), new Point3d(2, 2, 0), new Point3d(0, 2, 0), new Point3d(1, 1, 0), new Point3d(1, 0.5, 0)));
        var mesh = Meshes(s).Single();
        Assert.Equal(4.0, Area(mesh), 6);
        Assert.Equal(6, mesh.Vertices.Count);
      }
    }

    [Fact]
    public void ConvexHull3DWrapsTheRandomPointsUnlessCancelled()
    {
      using (var s = new CommandsTests.Session())
      {
        // With CancelImmediately=Yes the hull is cancelled before any mesh is added, and error
        // code -6 is reported.
        s.Run("TestQuasarenConvexHull3dCt CancelImmediately=Yes \"\"");
        Assert.Contains("errorCode -6 = cancelled", s.Text);
        Assert.Empty(Meshes(s));

        s.Run("TestQuasarenConvexHull3dCt CancelImmediately=No \"\"");
        var hull = Meshes(s).Single();
        Assert.True(hull.IsClosed);
        // The 20000 points lie in the unit cube: the hull nearly fills it.
        var box = hull.GetBoundingBox(true);
        // The range 0.99–1.0 allows for extreme points that fall just short of the cube's faces.
        Assert.InRange(box.Volume, 0.99, 1.0);
      }
    }

    [Fact]
    public void IntegralCurvesOfTheRotationFieldAreCirclesRoundTheOrigin()
    {
      using (var s = new CommandsTests.Session())
      {
        s.Run("TestQuasarenIntegralCurves");
        var curves = s.Doc.Objects.Select(o => o.Geometry).OfType<Curve>().ToArray();
        // Two curves, checked in order against radii sqrt(0.02) ≈ 0.141 and sqrt(0.1) ≈ 0.316.
        Assert.Equal(2, curves.Length);
        foreach (var (curve, radius) in curves.Zip(new[] { Math.Sqrt(0.02), Math.Sqrt(0.1) }, (c, r) => (c, r)))
        {
          Assert.True(curve.TryGetPolyline(out Polyline polyline));
          // Every polyline vertex must lie at that radius from the origin to 3 decimals.
          Assert.All(polyline, p => Assert.Equal(radius, p.DistanceTo(Point3d.Origin), 3));
        }
        // The inner circle (0.89 long) closes; the outer one stops at the length limit of 1.
        Assert.True(curves[0].IsClosed);
        // The outer circumference, 2π·0.316 ≈ 1.99, exceeds the limit, so that curve is cut at
        // length 1.
        Assert.Equal(1.0, curves[1].GetLength(), 6);
      }
    }

    [Fact]
    public void ShrinkWrapWrapsTheMeshAndItsVertices()
    {
      using (var s = new CommandsTests.Session())
      {
        // A radius-2 sphere, so its height is 4.
        var sphere = s.Doc.Objects.AddMesh(Mesh.CreateFromSphere(new Sphere(Point3d.Origin, 2), 10, 10));
        s.Run("TestShrinkWrapRhinoCommon " + sphere + " \"\"");
        // Skip(1) drops the input sphere, leaving the two wraps the command adds.
        var wraps = Meshes(s).Skip(1).ToArray();
        Assert.Equal(2, wraps.Length);
        foreach (var wrap in wraps)
        {
          Assert.True(wrap.IsClosed);
          // Each wrap must keep the sphere's height of 4 to 6 decimals.
          Assert.Equal(4.0, wrap.GetBoundingBox(true).Diagonal.Z, 6);
        }
      }
    }

    [Fact]
    public void GecCorpusReportsEachModelAndTheCommandHistory()
    {
      using (var s = new CommandsTests.Session())
      {
        // A fresh folder holds one unreadable .3dm, and the whole folder is deleted in the
        // finally.
        var folder = Path.Combine(Path.GetTempPath(), "GecCorpus" + Guid.NewGuid().ToString("N"));
        Directory.CreateDirectory(folder);
        try
        {
          // Plain text under a .3dm name can't open as a model, so its entry is the "could not
          // open" line.
          File.WriteAllText(Path.Combine(folder, "broken.3dm"), "not a model");
          var results = Path.Combine(folder, "out.txt");
          // The history and timing files are named after the results file: out.txt gives
          // out.history.txt and out.timing.txt.
          s.Run("TestGECCorpus " + folder + " " + results);
          Assert.Contains("## broken.3dm: could not open", File.ReadAllText(results));
          Assert.Contains("TestGECCorpus model: broken.3dm", File.ReadAllText(Path.Combine(folder, "out.history.txt")));
          Assert.StartsWith("broken.3dm: ", File.ReadAllText(Path.Combine(folder, "out.timing.txt")));
        }
        finally { Directory.Delete(folder, true); }
      }
    }

    [Fact]
    public void GradientHatchRemovesTheGradientOfThePickedHatchesAndShowsThemAgain()
    {
      using (var s = new CommandsTests.Session())
      {
        // Two 2 by 2 hatches at x = 0 and x = 3, each with a red-to-blue radial gradient. Only the
        // first is picked; the second shows that unpicked hatches are left alone.
        var squares = new[] { 0.0, 3.0 }.Select(x =>
        {
          var hatch = Hatch.Create(new PolylineCurve(new[] { new Point3d(x, 0, 0), new Point3d(x + 2, 0, 0), new Point3d(x + 2, 2, 0), new Point3d(x, 2, 0), new Point3d(x, 0, 0) }), 0, 0, 1, 0.001)[0];
          var gradient = new Rhino.Display.ColorGradient { GradientType = Rhino.Display.GradientType.Radial, StartPoint = new Point3d(x, 0, 0), EndPoint = new Point3d(x + 2, 2, 0) };
          gradient.SetColorStops(new[] { new Rhino.Display.ColorStop(System.Drawing.Color.Red, 0), new Rhino.Display.ColorStop(System.Drawing.Color.Blue, 1) });
          hatch.SetGradientFill(gradient);
          return s.Doc.Objects.AddHatch(hatch);
        }).ToArray();
        // A plain hatch among the picked ones is passed over when the gradient is read.
        var plain = s.Doc.Objects.AddHatch(Hatch.Create(new PolylineCurve(new[] { new Point3d(0, 5, 0), new Point3d(1, 5, 0), new Point3d(1, 6, 0), new Point3d(0, 5, 0) }), 0, 0, 1, 0.001)[0]);
        // The first square's id and the plain hatch's id, then Enter to end the pick, then the
        // Style=Linear and RemoveGradient options.
        s.Run("TestGradientHatch " + squares[0] + " " + plain + " \"\" Style=Linear RemoveGradient");
        Assert.Contains("Command TestGradientHatch: Success", s.Text);
        foreach (var id in new[] { squares[0], plain })
        {
          var o = s.Doc.Objects.FindId(id);
          // Each picked hatch must be visible after the run.
          Assert.False(o.IsHidden);
          Assert.Null(((Hatch)o.Geometry).GetGradientFill());
        }
        // The unpicked square keeps its radial gradient rather than the Linear style chosen.
        Assert.Equal(Rhino.Display.GradientType.Radial, ((Hatch)s.Doc.Objects.FindId(squares[1]).Geometry).GetGradientFill().GradientType);
      }
    }

    [Fact]
    public void ArrayPolarCopiesTheObjectsRoundTheCentre()
    {
      using (var s = new CommandsTests.Session())
      {
        var point = s.Doc.Objects.AddPoint(new Point3d(5, 0, 0));
        // The point's id, Enter, the centre 0,0,0, a count of 4, then Enter.
        s.Run("TestArrayPolar " + point + " \"\" 0,0,0 4 \"\"");
        var points = s.Doc.Objects.Select(o => o.Geometry).OfType<Rhino.Geometry.Point>().Select(p => p.Location).ToArray();
        // The 4 points include the original: at 360/4 = 90° steps, (5,0,0) goes to (0,5,0),
        // (-5,0,0) and (0,-5,0).
        Assert.Equal(4, points.Length);
        // Points are matched within 1e-9 to allow for rounding in the rotation.
        foreach (var expected in new[] { new Point3d(5, 0, 0), new Point3d(0, 5, 0), new Point3d(-5, 0, 0), new Point3d(0, -5, 0) })
          Assert.Contains(points, p => p.DistanceTo(expected) < 1e-9);
      }
    }

    [Fact]
    public void PackageManagerTestsFlipTheDebugFolderAndClearTheIgnoreList()
    {
      using (var s = new CommandsTests.Session())
      {
        // Reads the host's own PackageManager settings node, where the command's switch is stored.
        var options = Rhino.PlugIns.PlugIn.GetPluginSettings(RhinoApp.CurrentRhinoId, false).GetChild("Options").GetChild("PackageManager");
        // Only the inversion of the current value is checked, so the test passes from either
        // starting state.
        bool before = options.GetBool("UseDebugFolder", false);
        s.Run("TestPackageManagerDebugFolder");
        Assert.Equal(!before, options.GetBool("UseDebugFolder", false));
        Assert.Contains("Package Manager install directory: ", s.Text);

        var settings = global::Commands.CommandsPlugIn.Instance.CommandSettings("PackageManager");
        // Two entries are stored first, so clearing them is observable.
        settings.SetStringList("UnknownUserDataBlockList", new[] { "a", "b" });
        s.Run("TestPackageManagerClearUserDataIgnoreList");
        Assert.Empty(settings.GetStringList("UnknownUserDataBlockList"));
      }
    }
  }
}
