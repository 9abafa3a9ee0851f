/*
 * Runs the scripted mesh face commands on small meshes in a host session and reads the document
 * afterwards. Most tests use a strip of three faces with areas 1, 1 and 4, so the range typed on
 * the command line picks either the two unit faces or the large one. Checks cover faces moved into
 * a new mesh, a border curve added beside an unchanged mesh, sub-object selection, collapsing,
 * draft angle on a box, and the Cancel and Failure results.
 */
using System;
using System.Linq;
using Rhino.DocObjects;
using Rhino.Geometry;
using Xunit;

namespace Tests
{
  /// <summary>The mesh face tools of part 003, run from the host on typed input.</summary>
  [Collection("Host commands")]
  public class CommandsMeshTests
  {
    /// <summary>Three faces in a row: areas 1, 1 and 4.</summary>
    static Guid AddStrip(CommandsTests.Session s)
    {
      var mesh = new Mesh();
      // Faces 0 and 1 are unit squares from x = 0 to 2; face 2 runs (2,0), (4,0), (4,2), (2,2), a
      // 2 by 2 square of area 4.
      foreach (var p in new[] { new Point3d(0, 0, 0), new Point3d(1, 0, 0), new Point3d(2, 0, 0), new Point3d(4, 0, 0),
                                new Point3d(0, 1, 0), new Point3d(1, 1, 0), new Point3d(2, 1, 0), new Point3d(4, 2, 0), new Point3d(2, 2, 0) })
        mesh.Vertices.Add(p);
      mesh.Faces.AddFace(0, 1, 5, 4);
      mesh.Faces.AddFace(1, 2, 6, 5);
      mesh.Faces.AddFace(2, 3, 7, 8);
      return s.Doc.Objects.AddMesh(mesh);
    }

    [Fact]
    public void ExtractMeshFacesByAreaMovesTheFacesInTheRangeToANewMesh()
    {
      using (var s = new CommandsTests.Session())
      {
        var id = AddStrip(s);
        // The command keeps the last mode chosen, so this run sets it.
        s.Run("-ExtractMeshFacesByArea " + id + " BorderOnly=No SelectFacesLargerThan 2 SelectFacesSmallerThan 5 \"\"");
        var meshes = s.Doc.Objects.OfType<MeshObject>().ToList();
        Assert.Equal(2, meshes.Count);
        // The pattern yields -1 when the geometry is not a mesh, so the assertion fails rather
        // than throwing.
        Assert.Equal(2, s.Doc.Objects.FindId(id).Geometry is Mesh m ? m.Faces.Count : -1);
        var extracted = meshes.Single(o => o.Id != id).MeshGeometry;
        Assert.Equal(1, extracted.Faces.Count);
        Assert.Equal(4.0, extracted.Area(), 9);
      }
    }

    [Fact]
    public void BorderOnlyAddsTheOutlineOfTheFacesAsCurves()
    {
      using (var s = new CommandsTests.Session())
      {
        var id = AddStrip(s);
        // The range 0.5 to 1.5 takes both unit faces, whose joint outline is the 2 by 1 rectangle:
        // one closed curve of length 6. The source keeps all 3 faces.
        s.Run("-ExtractMeshFacesByArea " + id + " SelectFacesLargerThan 0.5 SelectFacesSmallerThan 1.5 BorderOnly=Yes \"\"");
        var curve = Assert.Single(s.Doc.Objects.OfType<CurveObject>()).CurveGeometry;
        Assert.True(curve.IsClosed);
        Assert.Equal(6.0, curve.GetLength(), 9);
        Assert.Equal(3, ((Mesh)s.Doc.Objects.FindId(id).Geometry).Faces.Count);
      }
    }

    [Fact]
    public void TurningBorderOnlyOffShowsMakeCopyOffAsTheFacesAreThenExtracted()
    {
      using (var s = new CommandsTests.Session())
      {
        // A square and a 4 by 1 face: only the long one passes the aspect ratio of 2.5.
        var mesh = new Mesh();
        foreach (var p in new[] { new Point3d(0, 0, 0), new Point3d(1, 0, 0), new Point3d(5, 0, 0), new Point3d(0, 1, 0), new Point3d(1, 1, 0), new Point3d(5, 1, 0) })
          mesh.Vertices.Add(p);
        mesh.Faces.AddFace(0, 1, 4, 3);
        mesh.Faces.AddFace(1, 2, 5, 4);
        var id = s.Doc.Objects.AddMesh(mesh);
        // The options set MakeCopy=Yes, then switch BorderOnly on and off again; the assertion
        // shows MakeCopy reads No afterwards.
        s.Run("-ExtractMeshFacesByAspectRatio " + id + " BorderOnly=No MakeCopy=Yes BorderOnly=Yes BorderOnly=No \"\"");
        // The last prompt shows what Enter does: the face is taken out, not copied.
        var prompts = s.Text.Split('\n').Where(l => l.StartsWith("Press Enter when done")).ToList();
        // Only the last prompt matters, because earlier prompts show the options as they stood
        // before the final toggle.
        Assert.EndsWith("MakeCopy=No )", prompts.Last().TrimEnd());
        // One face is left in the source, so the 4 by 1 face was removed rather than copied.
        Assert.Single(((Mesh)s.Doc.Objects.FindId(id).Geometry).Faces);
      }
    }

    [Fact]
    public void SelMeshFacesByAreaSelectsTheFacesAsSubObjects()
    {
      using (var s = new CommandsTests.Session())
      {
        var id = AddStrip(s);
        s.Run("-SelMeshFacesByArea " + id + " SelectFacesLargerThan 0.5 SelectFacesSmallerThan 1.5 \"\"");
        var picked = s.Doc.Objects.FindId(id).GetSelectedSubObjects();
        // Indices are sorted because only which faces are selected is asserted, not their order.
        Assert.Equal(new[] { 0, 1 }, picked.Select(c => c.Index).OrderBy(i => i).ToArray());
        Assert.All(picked, c => Assert.Equal(ComponentIndexType.MeshFace, c.ComponentIndexType));
      }
    }

    [Fact]
    public void CollapseMeshFacesByAreaCollapsesTheSmallFaces()
    {
      using (var s = new CommandsTests.Session())
      {
        var id = AddStrip(s);
        // The range 3 to 5 holds only the area 4 face. The assertion requires only that the face
        // count falls below 3, not which faces remain.
        s.Run("-CollapseMeshFacesByArea " + id + " SelectFacesLargerThan 3 SelectFacesSmallerThan 5 \"\"");
        var mesh = (Mesh)s.Doc.Objects.FindId(id).Geometry;
        Assert.True(mesh.Faces.Count < 3);
        Assert.Contains("Command CollapseMeshFacesByArea: Success", s.Text);
      }
    }

    [Fact]
    public void ExtractMeshFacesByDraftAngleTakesTheFacesTurnedToTheView()
    {
      using (var s = new CommandsTests.Session())
      {
        // One division per axis gives a unit cube of six quad faces.
        s.Run("MeshBox XNumber=1 YNumber=1 ZNumber=1 0,0,0 1,1,0 1");
        var box = Assert.Single(s.Doc.Objects.OfType<MeshObject>());
        // Angles 0 to 89 move three of the six faces into a new mesh and leave three in the box.
        s.Run("-ExtractMeshFacesByDraftAngle " + box.Id + " StartAngle=0 EndAngle=89 \"\"");
        Assert.Equal(3, ((Mesh)s.Doc.Objects.FindId(box.Id).Geometry).Faces.Count);
        Assert.Equal(3, s.Doc.Objects.OfType<MeshObject>().Single(o => o.Id != box.Id).MeshGeometry.Faces.Count);
      }
    }

    [Fact]
    public void ANonMeshOrNoFacesInRangeChangesNothing()
    {
      using (var s = new CommandsTests.Session())
      {
        var point = s.Doc.Objects.AddPoint(new Point3d(0, 0, 0));
        // No further input is given after the point's id, and the run ends with Cancel.
        s.Run("-ExtractMeshFacesByArea " + point);
        Assert.Contains("Command ExtractMeshFacesByArea: Cancel", s.Text);

        var id = AddStrip(s);
        // No face has an area from 10 to 20 (the largest is 4), so the command reports Failure and
        // the mesh keeps its 3 faces.
        s.Run("-ExtractMeshFacesByArea " + id + " BorderOnly=No SelectFacesLargerThan 10 SelectFacesSmallerThan 20 \"\"");
        Assert.Contains("Command ExtractMeshFacesByArea: Failure", s.Text);
        Assert.Equal(3, ((Mesh)s.Doc.Objects.FindId(id).Geometry).Faces.Count);
      }
    }

    [Fact]
    public void NgonBorderAddsAPolylineThroughTheBoundaryOfEachNgon()
    {
      using (var s = new CommandsTests.Session())
      {
        // A hexagon meshes as one n-gon of four triangles.
        var hexagon = new Polyline(Enumerable.Range(0, 6).Select(i => new Point3d(Math.Cos(i * Math.PI / 3), Math.Sin(i * Math.PI / 3), 0)));
        // The first point is repeated to close the polyline before it is meshed.
        hexagon.Add(hexagon[0]);
        var id = s.Doc.Objects.AddMesh(Mesh.CreateFromClosedPolyline(hexagon));
        s.Run("TestNgonBorder " + id);
        var border = Assert.IsAssignableFrom<Curve>(s.Doc.Objects.Single(o => o.Id != id).Geometry);
        Assert.True(border.TryGetPolyline(out Polyline pl));
        // The border is checked as six points that match the hexagon's six corners in order,
        // within 1e-6.
        Assert.Equal(6, pl.Count);
        Assert.All(Enumerable.Range(0, 6), i => Assert.True(pl[i].DistanceTo(hexagon[i]) < 1e-6));
      }
    }
  }
}
