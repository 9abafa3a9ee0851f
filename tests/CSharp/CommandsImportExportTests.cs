/*
 * These tests cover file import and export commands, several geometry test commands and the
 * package side panels, each run in a fresh session. Files go into a temporary folder from
 * NewFolder, which the test deletes in finally. Dialogs are answered through the static headless
 * Showing event. AnswerFileDialog gives a file dialog its path, and other tests read or fill a
 * command dialog before clicking its button. Each handler is detached in finally so it cannot
 * answer dialogs in later tests. The package panels' types are looked up by name and driven
 * through reflection.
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
  /// <summary>The import, export and geometry test commands of part 003, and its package side panels.</summary>
  [Collection("Host commands")]
  public class CommandsImportExportTests
  {
    /// <summary>
    /// A random name under the temp folder keeps runs from sharing a folder; the folder is created
    /// before its full path is returned.
    /// </summary>
    static string NewFolder() => Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), "h7-" + Path.GetRandomFileName())).FullName;

    /// <summary>Answers the next file dialog with the path (Ok).</summary>
    static EventHandler<Eto.Headless.ShowingEventArgs> AnswerFileDialog(string path)
    {
      // Only file dialogs are answered: the handler sets the dialog's FileName to the path and
      // reports Ok, so the command goes on without input. Any other widget passes through
      // untouched.
      return (o, e) => { if (e.Widget is Eto.Forms.FileDialog) { e.Handler.Set("FileName", path); e.Result = Eto.Forms.DialogResult.Ok; } };
    }

    [Fact]
    public void ImportStlFolderAddsAWeldedMeshNamedAfterEachFile()
    {
      var folder = NewFolder();
      try
      {
        // Two triangles sharing an edge (ASCII) and one triangle (binary).
        File.WriteAllText(Path.Combine(folder, "quad.stl"),
          "solid quad\n facet normal 0 0 1\n  outer loop\n   vertex 0 0 0\n   vertex 1 0 0\n   vertex 1 1 0\n  endloop\n endfacet\n" +
          " facet normal 0 0 1\n  outer loop\n   vertex 0 0 0\n   vertex 1 1 0\n   vertex 0 1 0\n  endloop\n endfacet\nendsolid quad\n");
        // Binary STL layout: an 80-byte header, a 32-bit triangle count, then per triangle a
        // normal and three vertices as twelve floats, and a 16-bit attribute count.
        using (var w = new BinaryWriter(File.Create(Path.Combine(folder, "tri.stl"))))
        {
          w.Write(new byte[80]);
          w.Write(1u);
          // The normal comes first, so the vertices written are (5,0,0), (6,0,0) and (5,1,0). The
          // check on vertex 1 below relies on this order surviving the import.
          foreach (var f in new float[] { 0, 0, 1, 5, 0, 0, 6, 0, 0, 5, 1, 0 }) w.Write(f);
          w.Write((ushort)0);
        }
        using (var s = new CommandsTests.Session())
        {
          s.Run("TestImportStlFolder " + folder);
          // Keyed by object name, which the command sets from each file name without its
          // extension; two meshes with one name would make ToDictionary throw.
          var meshes = s.Doc.Objects.OfType<MeshObject>().ToDictionary(o => o.Attributes.Name, o => o.MeshGeometry);
          Assert.Equal(new[] { "quad", "tri" }, meshes.Keys.OrderBy(k => k));
          // The ASCII file lists six vertices, but the two triangles share two of them, so welding
          // leaves 4.
          Assert.Equal(4, meshes["quad"].Vertices.Count);
          Assert.Equal(2, meshes["quad"].Faces.Count);
          Assert.Equal(new Point3d(6, 0, 0), (Point3d)meshes["tri"].Vertices[1]);

          // A folder that does not exist fails the command and adds nothing.
          s.Run("TestImportStlFolder " + Path.Combine(folder, "missing"));
          Assert.Equal(2, s.Doc.Objects.Count());
          Assert.Contains("Command TestImportStlFolder: Failure", s.Text);
        }
      }
      finally { Directory.Delete(folder, true); }
    }

    [Fact]
    public void CopySvgToClipboardPutsTheSelectedObjectsOfTheActiveViewOnTheClipboard()
    {
      using (var s = new CommandsTests.Session())
      {
        var circle = s.Doc.Objects.AddCircle(new Circle(new Point3d(5, 0, 0), 1));
        s.Doc.Objects.AddLine(new Point3d(0, 0, 0), new Point3d(10, 0, 0));
        // Only the circle is selected while the line is not, so the output shows that the command
        // takes the selection rather than every object.
        s.Doc.Objects.Select(circle);
        s.Run("CopySvgToClipboard");
        Assert.Contains("Command CopySvgToClipboard: Success", s.Text);
        var svg = new System.Xml.XmlDocument();
        // The clipboard holds the SVG as a stream under the format named here, which XmlDocument
        // loads directly.
        svg.Load((Stream)System.Windows.Forms.Clipboard.GetData("image/x-inkscape-svg"));
        // The circle only: the line is not selected.
        Assert.Equal("polygon", Assert.Single(svg.GetElementsByTagName("g")[0].ChildNodes.Cast<System.Xml.XmlNode>()).Name);
      }
    }

    [Fact]
    public void ExportWritesTheTypedTextAndDotToAModelFileThatReadsBack()
    {
      var folder = NewFolder();
      try
      {
        using (var s = new CommandsTests.Session())
        {
          // The text dialog (cancelled) gives the command's text a style of its own, written with the text.
          s.Run("Text");
          s.Run("-Text abc 0,0,0");
          s.Run("-Dot Hello 1,1,0");
          var path = Path.Combine(folder, "texts.3dm");
          s.Run("Export " + path);
          Assert.Contains("Command Export: Success", s.Text);

          // Reading the file back with File3dm shows that the export wrote the text and the dot as
          // their own geometry types.
          var geometry = Rhino.FileIO.File3dm.Read(path).Objects.Select(o => o.Geometry).ToList();
          Assert.Equal("abc", Assert.Single(geometry.OfType<TextEntity>()).PlainText);
          Assert.Equal("Hello", Assert.Single(geometry.OfType<TextDot>()).Text);
        }
      }
      finally { Directory.Delete(folder, true); }
    }

    [Fact]
    public void InsertFileBringsAnExportedModelInAsABlockAtThePickedPoint()
    {
      var folder = NewFolder();
      try
      {
        var path = Path.Combine(folder, "part.3dm");
        // The first session exports a single point and is disposed before the second starts, so
        // the insert begins from an empty document.
        using (var s = new CommandsTests.Session())
        {
          s.Run("Point 1,2,3");
          s.Run("Export " + path);
        }
        using (var s = new CommandsTests.Session())
        {
          // OK in the Insert dialog, inserting as a block at a point picked on the command line.
          EventHandler<Eto.Headless.ShowingEventArgs> ok = (o, e) =>
          {
            // Only the command dialog is handled. Its view model type is not referenced here, so
            // InsertAs and PromptInsertionPoint are set through reflection, with InsertAs parsed
            // from the enum name Block.
            if (!(e.Widget is Rhino.UI.Forms.CommandDialog dialog)) return;
            var model = dialog.DataContext;
            var insertAs = model.GetType().GetProperty("InsertAs");
            insertAs.SetValue(model, Enum.Parse(insertAs.PropertyType, "Block"));
            // Asking for an insertion point makes the command read 5,0,0 from the script line.
            model.GetType().GetProperty("PromptInsertionPoint").SetValue(model, true);
            dialog.OkButton.PerformClick();
          };
          Eto.Headless.HeadlessPlatform.Showing += ok;
          try { s.Run("-InsertFile " + path + " 5,0,0"); }
          finally { Eto.Headless.HeadlessPlatform.Showing -= ok; }
          Assert.Contains("Command InsertFile: Success", s.Text);
          var instance = Assert.IsType<InstanceObject>(Assert.Single(s.Doc.Objects));
          Assert.Equal(new Point3d(5, 0, 0), instance.InsertionPoint);
          // The block definition takes the exported file's name without its extension.
          Assert.Equal("part", instance.InstanceDefinition.Name);
          var point = Assert.IsType<Rhino.Geometry.Point>(Assert.Single(instance.InstanceDefinition.GetObjects()).Geometry);
          // The definition keeps the exported point at its original location; only the instance
          // sits at the picked point.
          Assert.Equal(new Point3d(1, 2, 3), point.Location);
        }
      }
      finally { Directory.Delete(folder, true); }
    }

    [Fact]
    public void ExportObjZUpWritesTheModelZAxisAsTheFileYAxis()
    {
      var folder = NewFolder();
      var path = Path.Combine(folder, "up.obj");
      // Attached before the session starts, so the export's file dialog is answered with the
      // target path.
      var showing = AnswerFileDialog(path);
      Eto.Headless.HeadlessPlatform.Showing += showing;
      try
      {
        using (var s = new CommandsTests.Session())
        {
          var mesh = new Mesh();
          mesh.Vertices.Add(1, 2, 3);
          mesh.Vertices.Add(4, 2, 3);
          mesh.Vertices.Add(4, 5, 3);
          mesh.Faces.AddFace(0, 1, 2);
          s.Doc.Objects.AddMesh(mesh, new ObjectAttributes { Name = "m" });

          // The mesh is picked by its name m, and the empty item ends the selection.
          s.Run("TestExportOBJ_ZUpCommand ZUp=yes m \"\"");
          var vertices = File.ReadAllLines(path).Where(l => l.StartsWith("v ")).ToArray();
          // With ZUp, the file's y is the model's z and the file's z is minus the model's y:
          // (1,2,3) is written as 1 3 -2, and (4,5,3) as 4 3 -5.
          Assert.Equal(new[] { "v 1 3 -2", "v 4 3 -2", "v 4 3 -5" }, vertices);
          // OBJ face indices start at 1, so the one face begins with index 1.
          Assert.Contains("f 1", File.ReadAllText(path));
        }
      }
      finally
      {
        Eto.Headless.HeadlessPlatform.Showing -= showing;
        Directory.Delete(folder, true);
      }
    }

    [Fact]
    public void CurveBooleanSubtractsTheSecondRegionFromTheFirst()
    {
      using (var s = new CommandsTests.Session())
      {
        // Repeating the first corner at the end closes each rectangle.
        Guid Rect(double x, double y, double w, double h, string name)
          => s.Doc.Objects.AddCurve(new PolylineCurve(new[] { new Point3d(x, y, 0), new Point3d(x + w, y, 0), new Point3d(x + w, y + h, 0), new Point3d(x, y + h, 0), new Point3d(x, y, 0) }), new ObjectAttributes { Name = name });
        Rect(0, 0, 10, 10, "a");
        Rect(5, 5, 10, 10, "b");
        Rect(2, 2, 2, 2, "hole");

        // An overlapping corner is cut away: 100 - 25 left, one outline, selected.
        s.Run("TestCurveBooleanInRhinoCommon a b");
        // The result is the only unnamed curve, since all the inputs carry names.
        var region = Assert.Single(s.Doc.Objects.OfType<CurveObject>(), o => string.IsNullOrEmpty(o.Attributes.Name));
        Assert.True(region.IsSelected(false) > 0);
        Assert.Equal(75, AreaMassProperties.Compute(region.CurveGeometry).Area, 6);
        // Deleting the first result keeps it out of the unnamed curves counted after the second
        // run.
        s.Doc.Objects.Delete(region, true);

        // A curve inside the first leaves a hole: its outline and the hole's.
        s.Run("TestCurveBooleanInRhinoCommon a hole");
        var outlines = s.Doc.Objects.OfType<CurveObject>().Where(o => string.IsNullOrEmpty(o.Attributes.Name)).Select(o => AreaMassProperties.Compute(o.CurveGeometry).Area).OrderBy(a => a);
        // Both areas come out positive: the outer 10 by 10 outline gives 100 and the 2 by 2 hole
        // gives 4, ordered smallest first.
        Assert.Equal(new[] { 4.0, 100.0 }, outlines.Select(a => Math.Round(a, 6)));
      }
    }

    [Fact]
    public void RH88025OffsetsTheFirstFaceAndTheBrepMeshInward()
    {
      using (var s = new CommandsTests.Session())
      {
        // A cube of side 4, centred at (2,2,2).
        var box = Brep.CreateFromBox(new BoundingBox(new Point3d(0, 0, 0), new Point3d(4, 4, 4)));
        s.Doc.Objects.AddBrep(box, new ObjectAttributes { Name = "box" });
        // The face's bounding box is taken before the command runs, to compare with where the
        // offset copy ends up.
        var face = box.Faces[0].ToBrep().GetBoundingBox(true);

        s.Run("TestRH88025 box");
        var added = s.Doc.Objects.Where(o => string.IsNullOrEmpty(o.Attributes.Name)).ToList();
        Assert.Equal(2, added.Count);
        // The two added objects are told apart by colour: red marks the offset surface, green the
        // mesh.
        var surface = added.Single(o => o.Attributes.ObjectColor.ToArgb() == System.Drawing.Color.Red.ToArgb());
        var moved = surface.Geometry.GetBoundingBox(true);
        // The face moved 1 along its normal (inward for the negative distance): its centre is 1 from where it was, towards the box centre.
        Assert.Equal(1, moved.Center.DistanceTo(face.Center), 6);
        Assert.True(moved.Center.DistanceTo(new Point3d(2, 2, 2)) < face.Center.DistanceTo(new Point3d(2, 2, 2)));
        var mesh = Assert.IsType<MeshObject>(added.Single(o => o.Attributes.ObjectColor.ToArgb() == System.Drawing.Color.Green.ToArgb()));
        // The mesh draws in its own colour because its colour source is the object.
        Assert.Equal(ObjectColorSource.ColorFromObject, mesh.Attributes.ColorSource);
      }
    }

    [Fact]
    public void RH88025CancelledAtThePickAddsNothing()
    {
      using (var s = new CommandsTests.Session())
      {
        // Esc at the first pick cancels each command before anything is made, so the document
        // stays empty.
        s.Run("TestRH88025 Esc");
        Assert.Contains("Command TestRH88025: Cancel", s.Text);
        s.Run("TestRH88025B Esc");
        Assert.Contains("Command TestRH88025B: Cancel", s.Text);
        Assert.Empty(s.Doc.Objects);
      }
    }

    [Fact]
    public void MultipleMatchMeshEdgeClosesTheGapBetweenTwoMeshes()
    {
      using (var s = new CommandsTests.Session())
      {
        var left = Mesh.CreateFromPlane(Plane.WorldXY, new Interval(0, 1), new Interval(0, 1), 1, 1);
        // The right mesh starts at x = 1.05, leaving a 0.05 gap to the left mesh's edge at x = 1.
        var right = Mesh.CreateFromPlane(Plane.WorldXY, new Interval(1.05, 2), new Interval(0, 1), 1, 1);
        s.Doc.Objects.AddMesh(left, new ObjectAttributes { Name = "left" });
        s.Doc.Objects.AddMesh(right, new ObjectAttributes { Name = "right" });

        // left is picked first, then right, and the empty item ends the picking.
        s.Run("TestMultipleMatchMeshEdge left right \"\"");
        var matched = s.Doc.Objects.OfType<MeshObject>().Where(o => string.IsNullOrEmpty(o.Attributes.Name)).ToList();
        Assert.Equal(2, matched.Count);
        Assert.All(matched, o => Assert.Equal(System.Drawing.Color.Blue.ToArgb(), o.Attributes.ObjectColor.ToArgb()));
        // The later mesh's near side moved onto the first one's edge (within the 0.1 distance); the first stays.
        var xs = matched.Select(o => o.MeshGeometry.Vertices.Select(v => Math.Round(v.X, 6)).Distinct().OrderBy(x => x).ToArray()).ToList();
        Assert.Contains(xs, x => x.SequenceEqual(new[] { 0.0, 1.0 }));
        Assert.Contains(xs, x => x.SequenceEqual(new[] { 1.0, 2.0 }));
        // The named inputs stay in the document beside the two matched copies.
        Assert.Equal(2, s.Doc.Objects.Count(o => !string.IsNullOrEmpty(o.Attributes.Name)));
      }
    }

    [Fact]
    public void SystemScreenInfoListsThePlugInsSavedWindowPositions()
    {
      // Set by the handler when the screen information dialog shows, from its first text area.
      string text = null;
      EventHandler<Eto.Headless.ShowingEventArgs> showing = (o, e) =>
      {
        if (e.Widget is Eto.Forms.Dialog d && d.Title == "Rhino Screen Information")
          text = d.Children.OfType<Eto.Forms.TextArea>().First().Text;
      };
      Eto.Headless.HeadlessPlatform.Showing += showing;
      try
      {
        using (var s = new CommandsTests.Session())
        {
          // The plug-in is found through its assembly so the test can write into its saved window
          // positions.
          var plugin = Rhino.PlugIns.PlugIn.Find(typeof(global::Commands.Commands.PointCommand).Assembly);
          var positions = plugin.WindowPositionSettings.AddChild("window-positions");
          // A made-up entry with X = 17, listed below as a tab-indented name followed by a doubly
          // indented key and value.
          positions.AddChild("H7Dialog").SetInteger("X", 17);
          // The entry is deleted in finally so it does not stay in the plug-in's settings after
          // the test.
          try
          {
            s.Run("TestSystemScreenInfo");
            Assert.StartsWith("Screen Information:", text);
            Assert.Contains("Window Positions (Commands):", text);
            Assert.Contains("\tH7Dialog:", text);
            Assert.Contains("\t\tX: 17", text);
          }
          finally { positions.DeleteChild("H7Dialog"); }
        }
      }
      finally { Eto.Headless.HeadlessPlatform.Showing -= showing; }
    }

    [Fact]
    public void SetPerFaceColorColoursThePickedFacesOfBrepsAndSubDs()
    {
      using (var s = new CommandsTests.Session())
      {
        var id = s.Doc.Objects.AddBrep(Brep.CreateFromBox(new BoundingBox(new Point3d(0, 0, 0), new Point3d(1, 1, 1))), new ObjectAttributes { Name = "box" });
        var quads = Mesh.CreateFromPlane(Plane.WorldXY, new Interval(0, 2), new Interval(0, 1), 2, 1);
        var subdId = s.Doc.Objects.AddSubD(SubD.CreateFromMesh(quads), new ObjectAttributes { Name = "sub" });

        // Faces are picked as object:fN: two faces of the box and the second face of the SubD.
        s.Run("TestSetPerFaceColor box:f0 box:f3 sub:f1 \"\" 255,0,0");
        var brep = ((BrepObject)s.Doc.Objects.FindId(id)).BrepGeometry;
        var red = System.Drawing.Color.FromArgb(255, 0, 0).ToArgb();
        // Only faces 0 and 3 of the box are red; the other four are not.
        Assert.Equal(new[] { 0, 3 }, Enumerable.Range(0, brep.Faces.Count).Where(i => brep.Faces[i].PerFaceColor.ToArgb() == red));
        var subd = (SubD)s.Doc.Objects.FindId(subdId).Geometry;
        // The pick sub:f1 names face index 1, which Find reaches by id 2; the face with id 1 is
        // left uncoloured.
        Assert.NotEqual(red, subd.Faces.Find(1).PerFaceColor.ToArgb());
        Assert.Equal(red, subd.Faces.Find(2).PerFaceColor.ToArgb());
      }
    }

    [Fact]
    public void PlanarBrepsIndexMapPassesEveryCheck()
    {
      using (var s = new CommandsTests.Session())
      {
        // Disjoint loops, a hole, joined segments, a stray arc, a bowtie, two planes, a null curve.
        s.Run("TestPlanarBrepsIndexMap");
        // Case 2 makes one brep from the rectangle and its hole, and its map holds input curves 0
        // and 1 together.
        Assert.Contains("2 rectangle with hole: 1 brep(s), map [[0,1]]", s.Text);
        Assert.DoesNotContain("FAIL", s.Text);
        Assert.Contains("TestPlanarBrepsIndexMap: all 45 checks passed", s.Text);
      }
    }

    [Fact]
    public void MacSettingsWriteIsSeenByTheReaderTakenBefore()
    {
      using (var s = new CommandsTests.Session())
      {
        s.Run("TestMacSettings");
        s.Run("TestMacSettings");
        // Only lines starting with BEFORE or AFTER are kept, and the last four of them, two from
        // each run, are compared.
        var lines = s.Text.Split('\n').Where(l => l.StartsWith("BEFORE") || l.StartsWith("AFTER")).Select(l => l.Trim()).ToArray();
        // The first run finds no value until its own write; the second finds it from the start.
        Assert.Equal(new[]
        {
          "BEFORE Success=False Key=\"new.test.key\" Value=\"\"",
          "AFTER Success=True Key=\"new.test.key\" Value=\"some.string.value.booger\"",
          "BEFORE Success=True Key=\"new.test.key\" Value=\"some.string.value.booger\"",
          "AFTER Success=True Key=\"new.test.key\" Value=\"some.string.value.booger\"",
        }, lines.Skip(lines.Length - 4));
      }
    }

    [Fact]
    public void PackageSidePanelsShowThePackageAndReportAVersionNoSourceHas()
    {
      using (var s = new CommandsTests.Session())
      {
        var asm = typeof(global::Commands.Commands.PointCommand).Assembly;
        var versions = new[]
        {
          new Yak.Version { Name = "h7-pkg", Number = "1.2.0", Authors = "Ann", HomepageUrl = "https://example.invalid/h7", Description = "Newest" },
          new Yak.Version { Name = "h7-pkg", Number = "1.0.0", Authors = "Bob", Description = "Older" },
        };
        // The view model type is looked up by name, so it is built through reflection with
        // non-public constructors allowed. The arguments are a package, its two known versions and
        // three more values, the last being 1.0.0.
        var info = Activator.CreateInstance(asm.GetType("Commands.ViewModels.PackageInformation"),
          System.Reflection.BindingFlags.Instance | System.Reflection.BindingFlags.Public | System.Reflection.BindingFlags.NonPublic, null,
          new object[] { new Yak.Package { Name = "h7-pkg", Version = "1.2.0" }, versions, null, false, "1.0.0" }, null);

        var panel = (Eto.Forms.Panel)Activator.CreateInstance(asm.GetType("Commands.UI.InstalledInfoPanel"), true);
        // Setting the data context fills the panel's labels and drop-down from the package
        // information.
        panel.DataContext = info;
        var controls = panel.Children.ToList();
        var labels = controls.OfType<Eto.Forms.Label>().Select(l => l.Text).ToList();
        Assert.Contains("h7-pkg", labels);
        Assert.Contains("1.0.0", labels);
        // The newest version is offered as the update, with its author.
        var versionsDropDown = controls.OfType<Eto.Forms.DropDown>().Single();
        // The drop-down lists the version numbers in the order given, newest first, and starts on
        // the first.
        Assert.Equal(new[] { "1.2.0", "1.0.0" }, versionsDropDown.DataStore.Cast<string>());
        Assert.Equal(0, versionsDropDown.SelectedIndex);
        Assert.Contains("Ann", labels);
        // Choosing the older one in the drop-down selects it.
        versionsDropDown.SelectedIndex = 1;
        Assert.Contains("Bob", panel.Children.OfType<Eto.Forms.Label>().Select(l => l.Text));

        // No source has the version: a warning, and no restart is asked for.
        string warning = null;
        // The warning has no widget of its own, so its text is taken from the event.
        EventHandler<Eto.Headless.ShowingEventArgs> showing = (o, e) => { if (e.Widget == null) warning = e.Text; };
        Eto.Headless.HeadlessPlatform.Showing += showing;
        // The restart flag is static, so it is saved, cleared for the check, and restored in
        // finally.
        var restart = global::Commands.CommandsPlugIn.PackageManagerApplicationRestartRequired;
        global::Commands.CommandsPlugIn.PackageManagerApplicationRestartRequired = false;
        try
        {
          // Clicking Update for a version that no source offers shows a warning naming the package
          // and leaves the restart flag false.
          controls.OfType<Eto.Forms.Button>().Single(b => b.Text == "Update").PerformClick();
          Assert.Contains("h7-pkg", warning);
          Assert.False(global::Commands.CommandsPlugIn.PackageManagerApplicationRestartRequired);
        }
        finally
        {
          Eto.Headless.HeadlessPlatform.Showing -= showing;
          global::Commands.CommandsPlugIn.PackageManagerApplicationRestartRequired = restart;
        }

        // With no results the caption shows instead of the package.
        asm.GetType("Commands.UI.InstalledInfoPanel").GetProperty("CaptionText").SetValue(panel, "Nothing found");
        // With NoResults set, the panel swaps its content for the no-results side panel, which
        // shows the caption set just before.
        asm.GetType("Commands.UI.InstalledInfoPanel").GetProperty("NoResults").SetValue(panel, true);
        Assert.Equal("Commands.UI.NoSearchResultsSidePanel", panel.Content.GetType().FullName);
        Assert.Contains("Nothing found", panel.Children.OfType<Eto.Forms.Label>().Select(l => l.Text));

        // The online panel shows the same package with its install button.
        var online = (Eto.Forms.Panel)Activator.CreateInstance(asm.GetType("Commands.UI.OnlineInfoPanel"), true);
        online.DataContext = info;
        Assert.Equal("Commands.UI.OnlinePackagesSidePanel", online.Content.GetType().FullName);
        Assert.Contains("h7-pkg", online.Children.OfType<Eto.Forms.Label>().Select(l => l.Text));
        // The online panel's Install button is enabled.
        Assert.True(online.Children.OfType<Eto.Forms.Button>().Single(b => b.Text == "Install").Enabled);
      }
    }
  }
}
