/*
 * These tests open a CommandsTests.Session, add a box or a mesh to its document, run a command
 * script through Run, then read the results back from the document or from the session's Text
 * output. The box is named "box" and the mesh "mesh", so the scripts can pick parts as box:e0 or
 * mesh:f0. Fillet results are checked through face counts and volume. The label test instead
 * watches the headless Showing event while the command's form is shown.
 */
using System;
using System.Linq;
using Rhino.DocObjects;
using Rhino.Geometry;
using Xunit;

namespace Tests
{
  /// <summary>The edge fillet command of part 003 on a 4 by 4 by 4 box, and the connected mesh faces command.</summary>
  [Collection("Host commands")]
  public class CommandsFilletEdgeTests
  {
    // The stand-in fillet is the arc faceted in 12 strips: the part cut away from a 4 long edge at radius 1.
    static readonly double CutPerEdge = 4 * (1 - 6 * Math.Sin(Math.PI / 24));

    /// <summary>
    /// Returns the id, so callers can fetch the geometry again after a command has run.
    /// </summary>
    static Guid AddBox(CommandsTests.Session s)
    {
      var box = Brep.CreateFromBox(new BoundingBox(new Point3d(0, 0, 0), new Point3d(4, 4, 4)));
      return s.Doc.Objects.AddBrep(box, new ObjectAttributes { Name = "box" });
    }

    [Fact]
    public void FilletEdgeRoundsThePickedEdgeAndKeepsTheBoxClosed()
    {
      using (var s = new CommandsTests.Session())
      {
        var id = AddBox(s);
        s.Run("FilletEdge Radius=1 box:e0 \"\"");

        var brep = (Brep)s.Doc.Objects.FindId(id).Geometry;
        Assert.True(brep.IsSolid);
        // The six box faces, plus one face for each of the 12 strips on the rounded edge.
        Assert.Equal(6 + 12, brep.Faces.Count);
        // 64 is the 4³ box volume; the check is to 6 decimal places.
        Assert.Equal(64 - CutPerEdge, brep.GetVolume(), 6);
      }
    }

    [Fact]
    public void APickedFaceFilletsItsEdgesButThosePickedAgain()
    {
      using (var s = new CommandsTests.Session())
      {
        var id = AddBox(s);
        // Face 0 is bounded by edges 0 to 3; taking out 1 and 3 leaves two opposite edges.
        s.Run("FilletEdge Radius=1 box:f0 box:e1 box:e3 \"\"");

        var brep = (Brep)s.Doc.Objects.FindId(id).Geometry;
        Assert.True(brep.IsSolid);
        Assert.Equal(64 - 2 * CutPerEdge, brep.GetVolume(), 6);
      }
    }

    [Fact]
    public void EdgesMeetingAtACornerAreRefusedAndTheBoxIsLeftAlone()
    {
      using (var s = new CommandsTests.Session())
      {
        var id = AddBox(s);
        var before = s.Doc.Objects.FindId(id).Geometry;
        s.Run("FilletEdge box:e0 box:e1 \"\"");

        Assert.Contains("Unable to fillet the selected edges.", s.Text);
        // Assert.Same passes only if the object still holds the very same geometry instance, so
        // the refused command has not replaced it.
        Assert.Same(before, s.Doc.Objects.FindId(id).Geometry);
        Assert.Equal(6, ((Brep)before).Faces.Count);
      }
    }

    [Fact]
    public void FilletEdgeShowsTheRadiusInItsOnScreenLabel()
    {
      using (var s = new CommandsTests.Session())
      {
        AddBox(s);
        string label = null, radius = null;
        EventHandler<Eto.Headless.ShowingEventArgs> look = (sender, e) =>
        {
          if (!(e.Widget is Eto.Forms.Form form) || form.GetType().Name != "FilletEdgeTetheredForm") return;
          label = form.Children.OfType<Eto.Forms.Label>().First().Text;
          // Radius is read by reflection and formatted to three decimals, so the label must show
          // exactly that text.
          radius = ((double)form.DataContext.GetType().GetProperty("Radius").GetValue(form.DataContext)).ToString("#0.000");
        };
        Eto.Headless.HeadlessPlatform.Showing += look;
        try { s.Run("FilletEdge \"\""); }
        finally { Eto.Headless.HeadlessPlatform.Showing -= look; }
        Assert.NotNull(radius);
        Assert.Equal(radius, label);
      }
    }

    [Fact]
    public void ExtractConnectedMeshFacesTakesTheFlatFacesAndLeavesTheBentOne()
    {
      using (var s = new CommandsTests.Session())
      {
        // Two flat quads side by side, and a third turned up square at the far edge.
        var mesh = new Mesh();
        foreach (var p in new[] { new Point3d(0, 0, 0), new Point3d(1, 0, 0), new Point3d(2, 0, 0), new Point3d(0, 1, 0), new Point3d(1, 1, 0), new Point3d(2, 1, 0), new Point3d(2, 0, 1), new Point3d(2, 1, 1) })
          mesh.Vertices.Add(p);
        mesh.Faces.AddFace(0, 1, 4, 3);
        mesh.Faces.AddFace(1, 2, 5, 4);
        // This face lies in the plane x = 2, at 90° to the flat pair, which is well past the 10°
        // limit.
        mesh.Faces.AddFace(2, 6, 7, 5);
        var id = s.Doc.Objects.AddMesh(mesh, new ObjectAttributes { Name = "mesh" });
        s.Run("-ExtractConnectedMeshFaces AngleBetween=10 mesh:f0 \"\"");

        Assert.Single(((Mesh)s.Doc.Objects.FindId(id).Geometry).Faces);
        // Single also fails unless the command added exactly one new object.
        var extracted = (Mesh)s.Doc.Objects.Single(o => o.Id != id).Geometry;
        Assert.Equal(2, extracted.Faces.Count);
        Assert.All(extracted.Vertices, v => Assert.Equal(0, v.Z));
      }
    }
  }
}
