/*
 * Runs the plug-in's commands inside a host session and checks what they leave in the document and
 * in the command history text. Each test opens a CommandsTests.Session, adds geometry to s.Doc,
 * and drives one command through s.Run with a scripted line in which "" answers a prompt with
 * Enter and Esc cancels it. The mesh repair tests reach the panel's view model by reflection
 * through Get and Execute. Commands that store settings are wrapped in KeptSettings, which
 * snapshots the settings on construction and writes the snapshot back on dispose, so values typed
 * in one test do not carry into the next.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Windows.Input;
using Rhino.DocObjects;
using Rhino.Geometry;
using Rhino.UI;
using Xunit;

namespace Tests
{
  /// <summary>The mesh, curve and surface, transform, settings and package tools of part 003, run from the host.</summary>
  [Collection("Host commands")]
  public class CommandsToolsTests
  {
    /// <summary>
    /// Reads a public property by name through reflection; GetProperty returns null for an unknown
    /// name, so a misspelt name surfaces as a NullReferenceException here rather than as a failed
    /// assertion.
    /// </summary>
    static object Get(object model, string name) { return model.GetType().GetProperty(name).GetValue(model); }
    /// <summary>
    /// Looks up the named property, casts it to ICommand (an InvalidCastException if it is not one)
    /// and executes it with a null parameter.
    /// </summary>
    static void Execute(object model, string command) { ((ICommand)Get(model, command)).Execute(null); }

    [Fact]
    public void MeshRepairChecksTheMeshRepairsTheTickedDefectsAndUndoes()
    {
      // Disposing the session at the end of the using block tears down the document these objects
      // were added to.
      using (var s = new CommandsTests.Session())
      {
        // A square of two triangles, the second turned over, and a flat triangle on the bottom edge.
        var mesh = new Mesh();
        // Vertex 4 lies on the edge from vertex 0 to vertex 1, so face (0,1,4) has three collinear
        // corners and no area. Face (0,1,2) runs counter-clockwise seen from +Z, while (0,3,2)
        // runs clockwise, so their normals point opposite ways.
        foreach (var p in new[] { new Point3d(0, 0, 0), new Point3d(1, 0, 0), new Point3d(1, 1, 0), new Point3d(0, 1, 0), new Point3d(0.5, 0, 0) })
          mesh.Vertices.Add(p);
        mesh.Faces.AddFace(0, 1, 2);
        mesh.Faces.AddFace(0, 3, 2);
        mesh.Faces.AddFace(0, 1, 4);
        var id = s.Doc.Objects.AddMesh(mesh);

        // The leading dash runs the command in its scripted form, so Visible=Yes is read from the
        // command line instead of from a dialog.
        s.Run("-MeshRepair Visible=Yes");
        var panelId = Commands.UI.MeshRepair.MeshRepairPanel.PanelId;
        Assert.True(Panels.IsPanelVisible(panelId));
        // GetPanel is keyed by the document's runtime serial number, so this is the panel instance
        // belonging to the session's document.
        var panel = Assert.IsType<Commands.UI.MeshRepair.MeshRepairPanel>(Panels.GetPanel(panelId, s.Doc.RuntimeSerialNumber));
        // The panel's DataContext is the view model; its members are reached only by name through
        // Get and Execute.
        var model = panel.DataContext;

        // The check runs against the selected mesh, so the object is selected before
        // CheckMeshCommand.
        s.Doc.Objects.Select(id);
        Execute(model, "CheckMeshCommand");
        var report = (string)Get(model, "TextAreaText");
        Assert.Contains("Mesh has 1 degenerate faces.", report);
        Assert.Contains("Mesh has 1 faces whose normals disagree", report);
        // The check ticks a box for each kind of defect it found; no face is repeated, so the
        // duplicate box stays unticked.
        Assert.True((bool)Get(model, "DegererateFacesChecked"));
        Assert.True((bool)Get(model, "InconsistentNormalsChecked"));
        Assert.False((bool)Get(model, "DuplicateFacesChecked"));

        // Repair acts on the ticked defects: the flat face goes (3 faces become 2), vertex 4 is
        // then used by no face and is dropped (5 vertices become 4), and the two triangles are
        // turned to agree.
        Execute(model, "RepairMeshCommand");
        var repaired = (Mesh)s.Doc.Objects.FindId(id).Geometry;
        Assert.Equal(2, repaired.Faces.Count);
        Assert.Equal(4, repaired.Vertices.Count);
        report = (string)Get(model, "TextAreaText");
        Assert.DoesNotContain("degenerate", report);
        Assert.DoesNotContain("disagree", report);
        // Once the diagonal is shared by two faces that agree, only the four outer edges of the
        // square are left with one face each.
        Assert.Contains("Mesh has 4 naked edges.", report);
        // Both triangles now face the same way.
        repaired.FaceNormals.ComputeFaceNormals();
        Assert.Equal(repaired.FaceNormals[0].Z, repaired.FaceNormals[1].Z, 6);

        // A repair makes the undo button available, and undoing puts the three-face mesh back
        // under the same id.
        Assert.True((bool)Get(model, "UndoButtonEnabled"));
        Execute(model, "UndoCommand");
        Assert.Equal(3, ((Mesh)s.Doc.Objects.FindId(id).Geometry).Faces.Count);

        // Toggle flips the panel from visible to hidden.
        s.Run("-MeshRepair Visible=Toggle");
        Assert.False(Panels.IsPanelVisible(panelId));
      }
    }

    [Fact]
    public void MeshCheckCountsNakedNonManifoldAndDuplicateFacesAndRepairSplitsDisjointPieces()
    {
      using (var s = new CommandsTests.Session())
      {
        // Three triangles on one edge (one of them twice), and a separate triangle.
        var mesh = new Mesh();
        // Faces 0 to 3 all use edge 0-1, which makes it the single non-manifold edge; faces 2 and
        // 3 are the same triangle. The triangle on vertices 5 to 7 touches nothing else, giving
        // two disjoint pieces.
        foreach (var p in new[] { new Point3d(0, 0, 0), new Point3d(1, 0, 0), new Point3d(0, 1, 0), new Point3d(0, -1, 0), new Point3d(0, 0, 1),
                                  new Point3d(5, 0, 0), new Point3d(6, 0, 0), new Point3d(5, 1, 0) })
          mesh.Vertices.Add(p);
        mesh.Faces.AddFace(0, 1, 2);
        mesh.Faces.AddFace(1, 0, 3);
        mesh.Faces.AddFace(1, 0, 4);
        mesh.Faces.AddFace(1, 0, 4);
        mesh.Faces.AddFace(5, 6, 7);
        // Defaults gives the starting parameters; Check fills in the counts through ref and
        // returns false because defects were found.
        var check = MeshCheckParameters.Defaults();
        var log = new Rhino.FileIO.TextLog();
        Assert.False(mesh.Check(log, ref check));
        Assert.Equal(1, check.NonManifoldEdgeCount);
        Assert.Equal(1, check.DuplicateFaceCount);
        Assert.Equal(2, check.DisjointMeshCount);
        // Seven naked edges: 1-2, 2-0, 0-3 and 3-1 from the joined group, plus the three edges of
        // the lone triangle. Edges 0-4 and 4-1 are not naked because the repeated face shares them
        // with its twin.
        Assert.Equal(7, check.NakedEdgeCount);
        Assert.Equal(0, check.DegenerateFaceCount);

        var id = s.Doc.Objects.AddMesh(mesh);
        s.Run("-MeshRepair Visible=Yes");
        var model = ((Commands.UI.MeshRepair.MeshRepairPanel)Panels.GetPanel(Commands.UI.MeshRepair.MeshRepairPanel.PanelId, s.Doc.RuntimeSerialNumber)).DataContext;
        // Clearing any earlier selection makes the new mesh the only selected object that the
        // check and repair act on.
        s.Doc.Objects.UnselectAll();
        s.Doc.Objects.Select(id);
        Execute(model, "CheckMeshCommand");
        // Disjoint pieces are reported but not ticked as a defect; the view model offers to split
        // them.
        Assert.Equal("Split 2 disjoint pieces", Get(model, "DisjointPiecesText"));
        Execute(model, "RepairMeshCommand");
        // After the repair the document holds one mesh object per piece; sorting the face counts
        // makes the comparison independent of the order the pieces were added.
        var meshes = s.Doc.Objects.OfType<MeshObject>().Select(o => o.MeshGeometry).ToList();
        Assert.Equal(2, meshes.Count);
        Assert.Equal(new[] { 1, 2 }, meshes.Select(m => m.Faces.Count).OrderBy(c => c).ToArray());
        s.Run("-MeshRepair Visible=No");
      }
    }
    [Fact]
    public void ReduceMeshCollapsesEdgesDownToTheTypedPercentageAndKeepsLockedPoints()
    {
      using (var s = new CommandsTests.Session())
      {
        // An 8 by 8 grid of quads over an 8 by 8 square: 64 quads, counted as 128 triangles.
        s.Run("MeshPlane XNumber=8 YNumber=8 0,0,0 8,8,0");
        var id = s.Doc.Objects.OfType<MeshObject>().Single().Id;
        // The script picks the mesh, ends selection with "", sets ReductionPercentage to 50 and
        // accepts with a second "".
        s.Run("-ReduceMesh " + id + " \"\" ReductionPercentage 50 \"\"");
        Assert.Contains("Command ReduceMesh: Success", s.Text);
        var mesh = (Mesh)s.Doc.Objects.FindId(id).Geometry;
        // 128 triangles at 50 percent: at most 64 triangles, quads counting as two.
        Assert.InRange(mesh.Faces.TriangleCount + 2 * mesh.Faces.QuadCount, 1, 64);
        // A flat square stays a flat square with its corners.
        Assert.Equal(64.0, mesh.Area(), 6);
        // Every vertex still has Z of 0 within nine decimals, so reduction kept the mesh in its
        // plane.
        Assert.All(mesh.Vertices.ToPoint3dArray(), p => Assert.Equal(0.0, p.Z, 9));
        var box = mesh.GetBoundingBox(true);
        // The far corner of the bounding box stays at (8,8,0), so the corner points survive the
        // edge collapses.
        Assert.Equal(new Point3d(8, 8, 0), box.Max);
      }
    }

    [Fact]
    public void ReduceMeshWithoutAMeshCancels()
    {
      using (var s = new CommandsTests.Session())
      {
        // Enter at the first pick prompt selects nothing, and the command ends with Cancel.
        s.Run("-ReduceMesh \"\"");
        Assert.Contains("Command ReduceMesh: Cancel", s.Text);
      }
    }

    [Fact]
    public void MeshCageEditMovesTheCaptivesWithTheTargetCage()
    {
      using (var s = new CommandsTests.Session())
      {
        var point = s.Doc.Objects.AddPoint(new Point3d(1, 2, 3));
        // A box mesh of one face per side from (0,0,0) to (4,4,4) serves as the reference cage.
        var cage = Mesh.CreateFromBox(new BoundingBox(new Point3d(0, 0, 0), new Point3d(4, 4, 4)), 1, 1, 1);
        var reference = s.Doc.Objects.AddMesh(cage);
        var moved = cage.DuplicateMesh();
        // The target cage is the reference moved 10 along X, so anything inside should move by
        // that amount.
        moved.Transform(Transform.Translation(10, 0, 0));
        var target = s.Doc.Objects.AddMesh(moved);
        // The line picks the captive point, ends selection, then picks the reference and target
        // cages; the last two answers go to the command's remaining prompts.
        s.Run("MeshCageEdit " + point + " \"\" " + reference + " " + target + " Yes 0.01");
        Assert.True(s.Text.Contains("Command MeshCageEdit: Success"), s.Text);
        // The command adds a new point and leaves the original, so the result is the one point
        // object whose id differs from the captive's.
        var added = s.Doc.Objects.OfType<PointObject>().Single(o => o.Id != point);
        // The captive at (1,2,3) moves with the cage by 10 in X to (11,2,3); Y and Z are
        // unchanged.
        Assert.Equal(11.0, added.PointGeometry.Location.X, 6);
        Assert.Equal(2.0, added.PointGeometry.Location.Y, 6);
        Assert.Equal(3.0, added.PointGeometry.Location.Z, 6);
      }
    }

    [Fact]
    public void MeshCageEditCancelledAtTheReferenceCageEndsWithCancel()
    {
      using (var s = new CommandsTests.Session())
      {
        var point = s.Doc.Objects.AddPoint(new Point3d(1, 2, 3));
        // Esc at the prompt for the reference cage cancels; the single remaining object shows
        // nothing was added.
        s.Run("MeshCageEdit " + point + " \"\" Esc");
        Assert.True(s.Text.Contains("Command MeshCageEdit: Cancel"), s.Text);
        Assert.Single(s.Doc.Objects);
      }
    }

    [Fact]
    public void SplitPointCloudSplitsAtTheTypedLineOrSaysAllAreOnOneSide()
    {
      using (var s = new CommandsTests.Session())
      {
        // Points at Y = 1, -1, 2 and 3, so a split along the X axis leaves one point below and
        // three above.
        var id = s.Doc.Objects.AddPointCloud(new[] { new Point3d(1, 1, 0), new Point3d(2, -1, 0), new Point3d(3, 2, 0), new Point3d(4, 3, 0) });
        s.Run("SplitPointCloud SplitBy=Line " + id + " 0,0,0 10,0,0");
        var clouds = s.Doc.Objects.OfType<PointCloudObject>().Select(o => o.PointCloudGeometry.Count).OrderBy(c => c).ToArray();
        Assert.Equal(new[] { 1, 3 }, clouds);

        // Splitting the one-point cloud again puts every point on the same side, so the command
        // reports Nothing.
        var one = s.Doc.Objects.OfType<PointCloudObject>().First(o => o.PointCloudGeometry.Count == 1).Id;
        s.Run("SplitPointCloud " + one + " 0,0,0 10,0,0");
        Assert.Contains("All the points are on the same side.", s.Text);
        Assert.Contains("Command SplitPointCloud: Nothing", s.Text);
      }
    }
    [Fact]
    public void RotateEachTurnsEachObjectAboutItsOwnCentre()
    {
      using (var s = new CommandsTests.Session())
      {
        // Line a is centred at x = 1 and line b at x = 12.
        var a = s.Doc.Objects.AddLine(new Line(new Point3d(0, 0, 0), new Point3d(2, 0, 0)));
        var b = s.Doc.Objects.AddLine(new Line(new Point3d(10, 0, 0), new Point3d(14, 0, 0)));
        // Both lines are picked, selection ends with "", and the two numeric answers go to the
        // command's prompts.
        s.Run("TestRotateEach " + a + " " + b + " \"\" 90 90");
        Assert.Contains("Command TestRotateEach: Success", s.Text);
        // A quarter turn about each line's own midpoint makes it stand along Y: both ends share
        // the centre's X and their Y values average to 0, e.g. a becomes (1,-1)-(1,1).
        foreach (var (id, centre) in new[] { (a, 1.0), (b, 12.0) })
        {
          var curve = ((CurveObject)s.Doc.Objects.FindId(id)).CurveGeometry;
          Assert.Equal(centre, curve.PointAtStart.X, 6);
          Assert.Equal(centre, curve.PointAtEnd.X, 6);
          Assert.Equal(0.0, (curve.PointAtStart.Y + curve.PointAtEnd.Y) / 2, 6);
        }
      }
    }
    [Fact]
    public void ScaleEachScalesASphereAboutItsCentre()
    {
      using (var s = new CommandsTests.Session())
      {
        // A sphere of radius 5 centred at (10,0,0) spans X from 5 to 15.
        var id = s.Doc.Objects.AddBrep(new Sphere(new Point3d(10, 0, 0), 5).ToRevSurface().ToBrep());
        // Scale factor 2 about the sphere's own centre doubles the radius to 10 without moving the
        // centre.
        s.Run("ScaleEach " + id + " \"\" 2 \"\"");
        Assert.Contains("Command ScaleEach: Success", s.Text);
        var sphere = ((BrepObject)s.Doc.Objects.FindId(id)).BrepGeometry;
        var box = sphere.GetBoundingBox(true);
        // The expected box is centre (10,0,0) plus and minus 10 on every axis; the message shows
        // the actual corners on failure.
        Assert.True(box.Min.DistanceTo(new Point3d(0, -10, -10)) < 1e-6 && box.Max.DistanceTo(new Point3d(20, 10, 10)) < 1e-6, box.Min + " / " + box.Max);
        // The sphere's surface grows with it: 4 pi r^2 of the radius 10.
        Assert.Equal(400 * Math.PI, AreaMassProperties.Compute(sphere).Area, 2);
      }
    }
    [Fact]
    public void IsolateToViewportShowsThePickedObjectsOnlyInTheActiveViewport()
    {
      using (var s = new CommandsTests.Session())
      {
        var a = s.Doc.Objects.AddPoint(new Point3d(1, 0, 0));
        var b = s.Doc.Objects.AddPoint(new Point3d(2, 0, 0));
        s.Run("IsolateToViewport " + a + " \"\"");
        Assert.Contains("Command IsolateToViewport: Success", s.Text);
        var viewport = s.Doc.Views.ActiveView.ActiveViewportID;
        // Only the picked object gets an override for the active viewport's id; the unpicked point
        // has none.
        Assert.True(s.Doc.Objects.FindId(a).Attributes.HasActiveInViewportOverride(viewport));
        Assert.False(s.Doc.Objects.FindId(b).Attributes.HasActiveInViewportOverride(viewport));
      }
    }
    [Fact]
    public void IsolateLockLocksTheOtherVisibleObjectsAndUnisolateLockUnlocksOnlyThose()
    {
      using (var s = new CommandsTests.Session())
      {
        var a = s.Doc.Objects.AddPoint(new Point3d(0, 0, 0));
        var b = s.Doc.Objects.AddPoint(new Point3d(1, 0, 0));
        var hidden = s.Doc.Objects.AddPoint(new Point3d(2, 0, 0));
        var lockedBefore = s.Doc.Objects.AddPoint(new Point3d(3, 0, 0));
        // One point is hidden and one locked before the command, to check that the command leaves
        // both alone.
        s.Doc.Objects.Hide(hidden, true);
        s.Doc.Objects.Lock(lockedBefore, true);

        s.Run("IsolateLock " + a + " \"\"");
        Assert.Contains("Command IsolateLock: Success", s.Text);
        Assert.False(s.Doc.Objects.FindId(a).IsLocked);
        // The other visible point is locked while the picked one stays unlocked, and the hidden
        // point stays hidden.
        Assert.True(s.Doc.Objects.FindId(b).IsLocked);
        Assert.True(s.Doc.Objects.FindId(hidden).IsHidden);

        s.Run("UnisolateLock");
        // UnisolateLock unlocks the point IsolateLock locked but leaves the point that was locked
        // beforehand locked.
        Assert.False(s.Doc.Objects.FindId(b).IsLocked);
        Assert.True(s.Doc.Objects.FindId(lockedBefore).IsLocked);
      }
    }
    [Fact]
    public void MigratePlugInsFindsNoEarlierVersionToMigrateFrom()
    {
      using (var s = new CommandsTests.Session())
      {
        // The session has no earlier install to migrate from, so the command says so and still
        // ends with Success.
        s.Run("-MigratePlugIns");
        Assert.Contains("No plug-ins found to migrate from previous Rhino version", s.Text);
        Assert.Contains("Command MigratePlugIns: Success", s.Text);
      }
    }

    /// <summary>Puts a command's stored settings back as they were.</summary>
    sealed class KeptSettings : IDisposable
    {
      /// <summary>
      /// The command's own stored settings object, found by its English name.
      /// </summary>
      readonly Rhino.PersistentSettings m_settings;
      /// <summary>
      /// Snapshot of every key and value present when the object was built.
      /// </summary>
      readonly Dictionary<string, object> m_values;

      public KeptSettings(string commandName)
      {
        // Single throws unless exactly one command of the plug-in has this English name.
        m_settings = Commands.CommandsPlugIn.Instance.GetCommands().Single(c => c.EnglishName == commandName).Settings;
        // Copying the entries into a new dictionary keeps the snapshot apart from later edits to
        // the stored settings.
        m_values = new Dictionary<string, object>(m_settings.Settings);
      }

      public void Dispose()
      {
        // Clearing first removes keys the command added during the test; the loop then writes back
        // every key of the snapshot.
        m_settings.Settings.Clear();
        foreach (var pair in m_values)
          m_settings.Settings[pair.Key] = pair.Value;
      }
    }

    /// <summary>Three quads in a row: aspect ratios 1, 4 and 2; the second has the only edge longer than 2.</summary>
    static Guid AddQuads(CommandsTests.Session s)
    {
      // Vertex 2i is at (x,0,0) and 2i+1 at (x,1,0), with x = 0, 1, 5, 7.
      var mesh = new Mesh();
      foreach (var x in new[] { 0.0, 1.0, 5.0, 7.0 })
      {
        mesh.Vertices.Add(x, 0, 0);
        mesh.Vertices.Add(x, 1, 0);
      }
      // Quad i runs counter-clockwise from x[i] to x[i+1]: widths 1, 4 and 2 at height 1 give
      // aspect ratios 1, 4 and 2, and only the middle one has an edge of 4.
      for (int i = 0; i < 3; i++)
        mesh.Faces.AddFace(2 * i, 2 * i + 2, 2 * i + 3, 2 * i + 1);
      return s.Doc.Objects.AddMesh(mesh);
    }

    [Fact]
    public void SelMeshFacesByAspectRatioSelectsTheFacesAtOrAboveTheTypedRatio()
    {
      using (var s = new CommandsTests.Session())
      using (new KeptSettings("SelMeshFacesByAspectRatio"))
      {
        var id = AddQuads(s);
        // With the mesh picked and a ratio of 2, faces 1 (ratio 4) and 2 (ratio exactly 2) are
        // selected, so the comparison includes equality.
        s.Run("-SelMeshFacesByAspectRatio " + id + " 2 \"\"");
        var picked = s.Doc.Objects.FindId(id).GetSelectedSubObjects();
        Assert.Equal(new[] { 1, 2 }, picked.Select(c => c.Index).OrderBy(i => i).ToArray());
        Assert.All(picked, c => Assert.Equal(ComponentIndexType.MeshFace, c.ComponentIndexType));
      }
    }

    [Fact]
    public void ExtractMeshFacesByEdgeLengthMovesTheFacesWithALongerEdgeToANewMesh()
    {
      using (var s = new CommandsTests.Session())
      using (new KeptSettings("ExtractMeshFacesByEdgeLength"))
      {
        var id = AddQuads(s);
        // Only face 1 has an edge longer than 3 (its 4-unit edges), so it moves out as a new 4 by
        // 1 quad of area 4 and two faces remain.
        s.Run("-ExtractMeshFacesByEdgeLength " + id + " SelectFaces=LongerThanEdgeLength EdgeLength=3 \"\"");
        Assert.Contains("Command ExtractMeshFacesByEdgeLength: Success", s.Text);
        Assert.Equal(2, ((Mesh)s.Doc.Objects.FindId(id).Geometry).Faces.Count);
        var extracted = s.Doc.Objects.OfType<MeshObject>().Single(o => o.Id != id).MeshGeometry;
        Assert.Equal(1, extracted.Faces.Count);
        Assert.Equal(4.0, extracted.Area(), 9);
      }
    }

    [Fact]
    public void ExtractMeshFacesByEdgeLengthOfEveryFaceLeavesTheMeshAsItWas()
    {
      using (var s = new CommandsTests.Session())
      using (new KeptSettings("ExtractMeshFacesByEdgeLength"))
      {
        // One unit quad, all of whose edges are longer than the length: the extraction is declined.
        var mesh = new Mesh();
        mesh.Vertices.Add(0, 0, 0); mesh.Vertices.Add(1, 0, 0); mesh.Vertices.Add(1, 1, 0); mesh.Vertices.Add(0, 1, 0);
        mesh.Faces.AddFace(0, 1, 2, 3);
        var id = s.Doc.Objects.AddMesh(mesh);
        // All four edges of the unit quad are longer than 0.5, so every face would be extracted;
        // the command leaves the mesh whole and adds nothing.
        s.Run("-ExtractMeshFacesByEdgeLength " + id + " SelectFaces=LongerThanEdgeLength EdgeLength=0.5 \"\"");
        var kept = Assert.IsType<MeshObject>(Assert.Single(s.Doc.Objects)).MeshGeometry;
        Assert.Equal(4, kept.Vertices.Count);
        Assert.Equal(1, kept.Faces.Count);
      }
    }

    [Fact]
    public void QuadrangulateMeshJoinsTrianglePairsOnlyWithinThePlanarityAngle()
    {
      using (var s = new CommandsTests.Session())
      using (new KeptSettings("QuadrangulateMesh"))
      {
        // A flat square and one folded by 45 degrees along its diagonal, each of two triangles.
        Guid AddPair(double fold)
        {
          var mesh = new Mesh();
          mesh.Vertices.Add(0, 0, 0);
          mesh.Vertices.Add(1, 0, 0);
          mesh.Vertices.Add(1, 1, 0);
          mesh.Vertices.Add(0, 1, fold);
          mesh.Faces.AddFace(0, 1, 2);
          mesh.Faces.AddFace(0, 2, 3);
          return s.Doc.Objects.AddMesh(mesh);
        }
        var flat = AddPair(0);
        var folded = AddPair(1);
        // Both meshes are picked, selection ends, Planarity is set to 5 and the prompt is
        // accepted: the flat pair joins into one quad and the folded pair stays as two triangles.
        s.Run("-QuadrangulateMesh " + flat + " " + folded + " \"\" Planarity=5 \"\"");
        var quad = Assert.Single(((Mesh)s.Doc.Objects.FindId(flat).Geometry).Faces);
        Assert.True(quad.IsQuad);
        Assert.Equal(2, ((Mesh)s.Doc.Objects.FindId(folded).Geometry).Faces.Count);
      }
    }

    [Fact]
    public void SelKeyValueSelectsTheObjectsWhoseMatchingKeyHoldsAMatchingValue()
    {
      using (var s = new CommandsTests.Session())
      {
        var a = s.Doc.Objects.AddPoint(new Point3d(0, 0, 0));
        var b = s.Doc.Objects.AddPoint(new Point3d(1, 0, 0));
        var c = s.Doc.Objects.AddPoint(new Point3d(2, 0, 0));
        // Point a carries Part=A-1, b carries Part=B-2 and c carries Maker=A-1.
        foreach (var (id, key, value) in new[] { (a, "Part", "A-1"), (b, "Part", "B-2"), (c, "Maker", "A-1") })
        {
          var obj = s.Doc.Objects.FindId(id);
          // SetUserString changes only the object's attribute copy; CommitChanges writes it back
          // to the document.
          obj.Attributes.SetUserString(key, value);
          obj.CommitChanges();
        }
        // Both patterns are wildcards that match regardless of case: "pa*" matches the key Part
        // and "a-?" matches A-1, so only a satisfies both, while b fails on the value and c on the
        // key.
        s.Run("SelKeyValue pa* a-?");
        Assert.Equal(new[] { a }, s.Doc.Objects.GetSelectedObjects(false, false).Select(o => o.Id).ToArray());
      }
    }

    [Fact]
    public void SelNamedSelectionSelectsASavedSelectionByTypedName()
    {
      using (var s = new CommandsTests.Session())
      {
        var a = s.Doc.Objects.AddPoint(new Point3d(0, 0, 0));
        var b = s.Doc.Objects.AddPoint(new Point3d(1, 0, 0));
        // Only b is selected when the selection is saved under the name Far.
        s.Doc.Objects.FindId(b).Select(true);
        s.Run("-NamedSelections Save Far");
        s.Doc.Objects.UnselectAll();
        // After clearing the selection, recalling Far by name selects b and nothing else.
        s.Run("-SelNamedSelection Far");
        Assert.Contains("Command SelNamedSelection: Success", s.Text);
        Assert.Equal(new[] { b }, s.Doc.Objects.GetSelectedObjects(false, false).Select(o => o.Id).ToArray());
      }
    }

    [Fact]
    public void HatchPatternImportReplacesAPatternOfTheSameNameAndExportAndDeleteWork()
    {
      using (var s = new CommandsTests.Session())
      {
        // A folder with a fresh GUID name keeps the pattern files apart from any other run; it is
        // removed in finally even when an assertion fails.
        var folder = Path.Combine(Path.GetTempPath(), "hatch-" + Guid.NewGuid().ToString("N"));
        Directory.CreateDirectory(folder);
        try
        {
          var one = Path.Combine(folder, "one.pat");
          var two = Path.Combine(folder, "two.pat");
          // Each .pat file starts with a *Brick header line and has one row per hatch line: the
          // first file has one, the second two.
          File.WriteAllText(one, "*Brick, courses\n0, 0,0, 0,0.5\n");
          File.WriteAllText(two, "*Brick, courses\n0, 0,0, 0,0.5\n90, 0,0, 0,0.5\n");
          s.Run("-HatchPattern Import " + one + " \"\"");
          // Importing the first file adds Brick with one hatch line.
          Assert.Equal(1, s.Doc.HatchPatterns.FindName("Brick").HatchLineCount);
          // A pattern of a name the document has already replaces it.
          s.Run("-HatchPattern Import " + two + " \"\"");
          Assert.Equal(2, s.Doc.HatchPatterns.FindName("Brick").HatchLineCount);

          var exported = Path.Combine(folder, "out.pat");
          s.Run("-HatchPattern Export Brick " + exported + " \"\"");
          // Reading the exported file back with ReadFromFile yields exactly one pattern, and it
          // carries the two lines of the replacement.
          Assert.Equal(2, Assert.Single(HatchPattern.ReadFromFile(exported, true)).HatchLineCount);

          s.Run("-HatchPattern Delete Brick \"\"");
          // After Delete, FindName returns null for the name.
          Assert.Null(s.Doc.HatchPatterns.FindName("Brick"));
        }
        finally
        {
          Directory.Delete(folder, true);
        }
      }
    }

    [Fact]
    public void ClearDrawOrderPutsThePickedObjectsBackToTheDefaultOrder()
    {
      using (var s = new CommandsTests.Session())
      {
        // FindId right after AddPoint gives the document objects whose attributes are edited
        // below.
        var a = s.Doc.Objects.FindId(s.Doc.Objects.AddPoint(new Point3d(0, 0, 0)));
        var b = s.Doc.Objects.FindId(s.Doc.Objects.AddPoint(new Point3d(1, 0, 0)));
        // Attribute edits take effect only through CommitChanges; a is put in front (3) and b
        // behind (-2).
        a.Attributes.DisplayOrder = 3;
        a.CommitChanges();
        b.Attributes.DisplayOrder = -2;
        b.CommitChanges();
        // Only a is picked, so a returns to the default order 0 while b keeps -2.
        s.Run("ClearDrawOrder " + a.Id + " \"\"");
        Assert.Equal(0, s.Doc.Objects.FindId(a.Id).Attributes.DisplayOrder);
        Assert.Equal(-2, s.Doc.Objects.FindId(b.Id).Attributes.DisplayOrder);
      }
    }

    [Fact]
    public void DraftAngleAnalysisTurnsTheModeOnForThePickedSolid()
    {
      using (var s = new CommandsTests.Session())
      {
        // A unit box is picked; the point at (5,0,0) is left out to show the mode is set per
        // object.
        var box = s.Doc.Objects.AddBrep(Brep.CreateFromBox(new BoundingBox(0, 0, 0, 1, 1, 1)));
        var point = s.Doc.Objects.AddPoint(new Point3d(5, 0, 0));
        s.Run("-DraftAngleAnalysis " + box + " \"\"");
        Assert.Contains("Command DraftAngleAnalysis: Success", s.Text);
        // The draft angle mode is looked up by the host's built-in id.
        var mode = Rhino.Display.VisualAnalysisMode.Find(Rhino.Display.VisualAnalysisMode.RhinoDraftAngleAnalysisModeId);
        Assert.True(s.Doc.Objects.FindId(box).InVisualAnalysisMode(mode));
        Assert.False(s.Doc.Objects.FindId(point).InVisualAnalysisMode());
        // Switches the analysis mode off again on the box before the session ends.
        s.Doc.Objects.FindId(box).EnableVisualAnalysisMode(mode, false);
      }
    }
  }
}
