/*
 * Runs the surface commands by name in a host session and checks the geometry they leave in the
 * document. Several tests build their input from Patch, a small NURBS patch whose end sections lie
 * on the surface, so edges can be placed at known coordinates and results compared against them
 * within tolerances. Objects are passed to commands by id in the command text, with a ":e" or ":f"
 * suffix and an index naming an edge or face of that object. Options are answered in the same text
 * or from a headless Showing handler.
 */
using System;
using System.Linq;
using Rhino;
using Rhino.DocObjects;
using Rhino.Geometry;
using Xunit;

namespace Tests
{
  /// <summary>The surface tools of part 003 (silhouettes, merge, multi-match, Make2D, developable loft, spheres, grip alignment) run from the host by name.</summary>
  [Collection("Host commands")]
  public class CommandsSurfaceToolsTests
  {
    /// <summary>A surface of degree 2 across x (three sections, each given as x,z) and 1 along y, from y = 0 to 1.</summary>
    static NurbsSurface Patch(params double[] xz)
    {
      // Section i gives the control points (x_i, 0, z_i) and (x_i, 1, z_i), so the 3 by 2 grid
      // runs along x and then y; Patch(0, 0, 0.5, 0, 1, 0) is the flat unit square from x = 0 to
      // 1.
      var points = Enumerable.Range(0, 3).SelectMany(i => new[] { new Point3d(xz[2 * i], 0, xz[2 * i + 1]), new Point3d(xz[2 * i], 1, xz[2 * i + 1]) });
      // Three points at degree 2 make a single span whose first and last sections are on the
      // surface, while the middle one only pulls it.
      return NurbsSurface.CreateFromPoints(points, 3, 2, 2, 1);
    }

    [Fact]
    public void SilhouetteOfASphereIsTheCircleWhereItTurnsAwayFromTheCamera()
    {
      using (var s = new CommandsTests.Session())
      {
        var center = new Point3d(1, 2, 3);
        var sphere = s.Doc.Objects.AddSurface(NurbsSurface.CreateFromSphere(new Sphere(center, 2)));
        s.Run("Silhouette " + sphere + " \"\"");
        var vp = s.Doc.Views.ActiveView.ActiveViewport;
        // One closed outline, as long as a great circle (the camera is far off).
        var c = Assert.Single(s.Doc.Objects.OfType<CurveObject>()).CurveGeometry;
        Assert.True(c.IsClosed);
        // A sphere of radius 2 has great circles of length 2π·2 = 4π ≈ 12.57, checked to one
        // decimal.
        Assert.Equal(4 * Math.PI, c.GetLength(), 1);
        // Eleven points at fractions 0, 0.1 … 1 of the domain must lie on the sphere and on the
        // outline.
        for (int i = 0; i <= 10; i++)
        {
          var p = c.PointAt(c.Domain.ParameterAt(i / 10.0));
          Assert.Equal(2, p.DistanceTo(center), 1);
          // In a parallel view the sight line is the camera direction; in a perspective view it
          // runs from the camera to the point.
          var view = vp.IsParallelProjection ? vp.CameraDirection : p - vp.CameraLocation;
          view.Unitize();
          var normal = p - center; normal.Unitize();
          Assert.True(Math.Abs(normal * view) < 0.05, "the normal is square to the view at the outline");
        }
      }
    }

    [Fact]
    public void MergeSrfJoinsTwoTouchingSurfacesIntoOneAndRefusesApartOnes()
    {
      using (var s = new CommandsTests.Session())
      {
        var a = s.Doc.Objects.AddSurface(Patch(0, 0, 0.5, 0, 1, 0));
        // b starts at x = 1, z = 0, on the edge of a, and rises to z = 1 at x = 2; far lies 4
        // units away and touches neither.
        var b = s.Doc.Objects.AddSurface(Patch(1, 0, 1.5, 0.5, 2, 1));
        var far = s.Doc.Objects.AddSurface(Patch(5, 0, 5.5, 0, 6, 0));

        s.Run("-MergeSrf " + a + " " + far);
        Assert.Contains("Failed to merge surfaces", s.Text);
        // The failed merge leaves all three surfaces in place and none hidden.
        Assert.Equal(3, s.Doc.Objects.Count());
        Assert.All(s.Doc.Objects, o => Assert.True(o.Visible));

        s.Run("-MergeSrf " + a + " " + b);
        // After the merge only one object besides far remains, and it must be the merged Brep.
        var merged = Assert.Single(s.Doc.Objects.Where(o => o.Id != far)).Geometry as Brep;
        Assert.NotNull(merged);
        var srf = merged.Faces[0].UnderlyingSurface();
        var bbox = srf.GetBoundingBox(true);
        Assert.Equal(0, bbox.Min.X, 3);
        Assert.Equal(2, bbox.Max.X, 3);
        Assert.Equal(1, bbox.Max.Z, 3);
        // Both halves lie on the merged surface.
        foreach (var p in new[] { new Point3d(0.5, 0.5, 0), new Point3d(1.5, 0.5, 0.5), new Point3d(2, 1, 1) })
        {
          // The probes come from a, from the middle of b and from b's far corner; each must be
          // within 0.05 of its closest point on the merged surface.
          srf.ClosestPoint(p, out double u, out double v);
          Assert.True(srf.PointAt(u, v).DistanceTo(p) < 0.05);
        }
      }
    }

    [Fact]
    public void MultiMatchMovesTheNearSideOfTheSurfaceOntoThePickedEdge()
    {
      using (var s = new CommandsTests.Session())
      {
        var id = s.Doc.Objects.AddSurface(Patch(0, 0, 0.5, 0, 1, 0));
        // The target's side at x = 1.2 is straight along y at z = 0.3, a known place for the
        // matched side.
        var target = Patch(1.2, 0.3, 1.6, 0.3, 2, 0.6).ToBrep();
        var targetId = s.Doc.Objects.AddBrep(target);
        // Picks the target edge whose two ends have x = 1.2, the side nearest the surface.
        int edge = Enumerable.Range(0, target.Edges.Count).Single(i => Math.Abs(target.Edges[i].PointAtStart.X - 1.2) < 1e-9 && Math.Abs(target.Edges[i].PointAtEnd.X - 1.2) < 1e-9);
        s.Run("TestMultiMatch " + id + " " + targetId + ":e" + edge + " \"\"");
        Assert.Contains("Command TestMultiMatch: Success", s.Text);
        var g = s.Doc.Objects.FindId(id).Geometry;
        // Accepts the result either as a surface or as the first face of a Brep.
        var srf = g as Surface ?? ((Brep)g).Faces[0].UnderlyingSurface();
        var du = srf.Domain(0); var dv = srf.Domain(1);
        for (int k = 0; k <= 4; k++)
        {
          double v = dv.ParameterAt(k / 4.0);
          // For five v values the side at u = T1, which was at x = 1, must now sit at x = 1.2, z =
          // 0.3, while the side at u = T0 stays at (0, k/4, 0).
          var matched = srf.PointAt(du.T1, v);
          Assert.True(matched.DistanceTo(new Point3d(1.2, matched.Y, 0.3)) < 1e-3, matched.ToString());
          Assert.True(srf.PointAt(du.T0, v).DistanceTo(new Point3d(0, k / 4.0, 0)) < 1e-9, "the far side stays");
        }
      }
    }

    [Fact]
    public void MultiMatchOnAFaceOfAPolysurfaceKeepsItsOtherFaces()
    {
      using (var s = new CommandsTests.Session())
      {
        var box = Brep.CreateFromBox(new BoundingBox(new Point3d(0, 0, -1), new Point3d(1, 1, 0)));
        var id = s.Doc.Objects.AddBrep(box);
        // The box runs from z = -1 to 0, so the top face is the one whose lowest point is at z =
        // 0.
        int top = Enumerable.Range(0, box.Faces.Count).Single(i => box.Faces[i].GetBoundingBox(true).Min.Z > -1e-9);
        var target = Patch(1.2, 0.3, 1.6, 0.3, 2, 0.6).ToBrep();
        var targetId = s.Doc.Objects.AddBrep(target);
        int edge = Enumerable.Range(0, target.Edges.Count).Single(i => Math.Abs(target.Edges[i].PointAtStart.X - 1.2) < 1e-9 && Math.Abs(target.Edges[i].PointAtEnd.X - 1.2) < 1e-9);
        // The face suffix names the top face of the box as the surface to match.
        s.Run("TestMultiMatch " + id + ":f" + top + " " + targetId + ":e" + edge + " \"\"");
        Assert.Contains("Command TestMultiMatch: Success", s.Text);
        var result = (Brep)s.Doc.Objects.FindId(id).Geometry;
        Assert.Equal(6, result.Faces.Count);
        // The bottom face is left where it was.
        Assert.Contains(Enumerable.Range(0, 6), i => Math.Abs(result.Faces[i].GetBoundingBox(true).Max.Z + 1) < 1e-9);
      }
    }

    [Fact]
    public void MultiMatchRefusesACurveThatIsNoEdge()
    {
      using (var s = new CommandsTests.Session())
      {
        var id = s.Doc.Objects.AddSurface(Patch(0, 0, 0.5, 0, 1, 0));
        var line = s.Doc.Objects.AddLine(new Point3d(1.2, 0, 0.3), new Point3d(1.2, 1, 0.3));
        s.Run("TestMultiMatch " + id + " " + line + " \"\"");
        // The line's id is not taken as an edge: it is echoed as an unknown value, and the command
        // still reports Success.
        Assert.Contains("Unknown command option or value: " + line, s.Text);
        Assert.Contains("Command TestMultiMatch: Success", s.Text);
      }
    }

    [Fact]
    public void Make2DDrawsTheBoxSeenFromAbove()
    {
      using (var s = new CommandsTests.Session())
      {
        var vp = s.Doc.Views.ActiveView.ActiveViewport;
        // A plan view down the Z axis with x and y as its axes, so the drawing is the box's top
        // outline.
        vp.SetToPlanView(Point3d.Origin, Vector3d.XAxis, Vector3d.YAxis, false);
        var box = s.Doc.Objects.AddBrep(Brep.CreateFromBox(new BoundingBox(new Point3d(3, 1, 0), new Point3d(13, 5, 2))));
        int boxLayer = s.Doc.Objects.FindId(box).Attributes.LayerIndex;
        s.Run("-Make2D " + box + " \"\" \"\"");
        Assert.Contains("Command Make2D: Success", s.Text);
        // The box stays on its layer.
        Assert.Equal(boxLayer, s.Doc.Objects.FindId(box).Attributes.LayerIndex);
        var drawn = s.Doc.Objects.OfType<CurveObject>().ToList();
        Assert.NotEmpty(drawn);
        var bbox = BoundingBox.Empty;
        foreach (var c in drawn) bbox.Union(c.CurveGeometry.GetBoundingBox(true));
        // The outline seen from above: 10 by 4, flat on the world XY plane.
        Assert.Equal(10, bbox.Max.X - bbox.Min.X, 6);
        Assert.Equal(4, bbox.Max.Y - bbox.Min.Y, 6);
        Assert.Equal(0, bbox.Max.Z - bbox.Min.Z, 6);
        // On the visible curves layer under the output layer.
        var layer = s.Doc.Layers[drawn[0].Attributes.LayerIndex];
        Assert.Equal("Curves", layer.Name);
        Assert.Equal("Visible", s.Doc.Layers.FindId(layer.ParentLayerId).Name);
      }
    }

    [Fact]
    public void Make2DTakesTheLayerNameTypedInItsDialog()
    {
      using (var s = new CommandsTests.Session())
      {
        s.Doc.Views.ActiveView.ActiveViewport.SetToPlanView(Point3d.Origin, Vector3d.XAxis, Vector3d.YAxis, false);
        var box = s.Doc.Objects.AddBrep(Brep.CreateFromBox(new BoundingBox(new Point3d(0, 0, 0), new Point3d(2, 2, 2))));
        EventHandler<Eto.Headless.ShowingEventArgs> type = (sender, e) =>
        {
          // Only the command dialog is answered: its single text box takes the output layer name,
          // and OK is clicked after typing "Plan".
          if (!(e.Widget is Rhino.UI.Forms.CommandDialog dialog)) return;
          ((Eto.Forms.Container)dialog.Content).Children.OfType<Eto.Forms.TextBox>().Single().Text = "Plan";
          dialog.OkButton.PerformClick();
        };
        Eto.Headless.HeadlessPlatform.Showing += type;
        try { s.Run("Make2D " + box + " \"\""); }
        finally { Eto.Headless.HeadlessPlatform.Showing -= type; }
        Assert.Contains("Command Make2D: Success", s.Text);
        var drawn = s.Doc.Objects.OfType<CurveObject>().First();
        var layer = s.Doc.Layers[drawn.Attributes.LayerIndex];
        // The typed name is expected two levels above the curve's layer, where the test above
        // finds the Curves and Visible layers.
        var root = s.Doc.Layers.FindId(s.Doc.Layers.FindId(layer.ParentLayerId).ParentLayerId);
        Assert.Equal("Plan", root.Name);
      }
    }

    [Fact]
    public void MergeSrfTakesAToleranceTypedBeforeTheSurfaces()
    {
      using (var s = new CommandsTests.Session())
      {
        var a = s.Doc.Objects.AddSurface(Patch(0, 0, 0.5, 0, 1, 0));
        var b = s.Doc.Objects.AddSurface(Patch(1, 0, 1.5, 0.5, 2, 1));
        // The Tolerance option and its value come first in the typed text, before the two surface
        // ids; the merge leaves a single Brep.
        s.Run("-MergeSrf Tolerance 0.01 " + a + " " + b);
        Assert.IsType<Brep>(Assert.Single(s.Doc.Objects).Geometry);
      }
    }

    [Fact]
    public void DevLoftAddsTheRuledSurfaceBetweenTheRails()
    {
      using (var s = new CommandsTests.Session())
      {
        // A degree-2 arch on control points (0,0,0), (5,4,0) and (10,0,0); its copy 3 units higher
        // is the second rail.
        var rail0 = Curve.CreateControlPointCurve(new[] { new Point3d(0, 0, 0), new Point3d(5, 4, 0), new Point3d(10, 0, 0) }, 2);
        var rail1 = rail0.DuplicateCurve();
        rail1.Translate(new Vector3d(0, 0, 3));
        var r0 = s.Doc.Objects.AddCurve(rail0);
        var r1 = s.Doc.Objects.AddCurve(rail1);
        s.Run("DevLoft " + r0 + " " + r1 + " \"\"");
        var brep = s.Doc.Objects.Select(o => o.Geometry).OfType<Brep>().Single();
        foreach (var v in brep.Vertices.Select(x => x.Location))
        {
          // The rails are at z = 0 and z = 3, so z = 1.5 splits the corners between them.
          var rail = v.Z < 1.5 ? rail0 : rail1;
          rail.ClosestPoint(v, out double t);
          Assert.True(rail.PointAt(t).DistanceTo(v) < 1e-6, "every corner lies on a rail");
        }
        // The surface between a curve and its copy moved straight up is a vertical strip, so its
        // area is the rail length times the height 3, checked to whole units.
        Assert.Equal(rail0.GetLength() * 3, brep.GetArea(), 0);
      }
    }

    [Fact]
    public void SubDSphereAddsASubDOfTheTypedRadiusAtTheCenter()
    {
      using (var s = new CommandsTests.Session())
      {
        // The center is typed as a point and the radius as a number.
        s.Run("TestSubDSphere 4,0,0 2");
        var subd = Assert.IsType<SubD>(Assert.Single(s.Doc.Objects).Geometry);
        var box = subd.GetBoundingBox(true);
        Assert.True(box.Center.DistanceTo(new Point3d(4, 0, 0)) < 0.05);
        // The quad sphere (a cube split once) reaches the sphere at its face middles: 4 across.
        Assert.Equal(4, box.Max.X - box.Min.X, 1);
        Assert.Equal(4, box.Max.Z - box.Min.Z, 1);
      }
    }

    [Fact]
    public void AlignControlPointsMovesThePickedGripsOntoTheTypedLine()
    {
      using (var s = new CommandsTests.Session())
      {
        var id = s.Doc.Objects.AddSurface(Patch(0, 0, 3, 1, 6, 0));
        var owner = s.Doc.Objects.FindId(id);
        owner.GripsOn = true;
        // The control points of the side y = 1 are picked.
        foreach (var g in owner.GetGrips().Where(g => g.CurrentLocation.Y == 1)) g.Select(true);
        s.Run("TestAlignControlPoints Align=Line \"\" 0,3,2 10,3,2");
        var srf = ((Surface)s.Doc.Objects.FindId(id).Geometry).ToNurbsSurface();
        for (int i = 0; i < 3; i++)
        {
          // Patch keeps index i along x and index 1 for y = 1; each picked grip at (3i, 1, z) must
          // land on the closest point of the line, (3i, 3, 2).
          srf.Points.GetPoint(i, 1, out Point3d moved);
          Assert.True(moved.DistanceTo(new Point3d(3 * i, 3, 2)) < 1e-9, moved.ToString());
          srf.Points.GetPoint(i, 0, out Point3d kept);
          Assert.Equal(0, kept.Y);
        }
      }
    }
  }
}
