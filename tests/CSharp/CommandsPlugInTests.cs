/*
 * Tests commands and dialogs of the commands plug-in as the host runs them: planar Booleans, named
 * selections, the protocol link, the licenses page, SubD primitives, annotation styles, the
 * package manager, Insert and block properties, EditOptions, the Rebuild dialog, block attribute
 * keys, SelHatchPattern and printing. Commands run by their command-line text through a
 * CommandsTests.Session. Dashed names are the scripted forms, and the interactive forms' dialogs
 * are answered by handlers on HeadlessPlatform.Showing. Internal types are found by name in the
 * assembly of PointCommand and driven through the Get and Call reflection helpers. Many checks
 * read the session's log for a command's result line, or look up objects again by id after a
 * command has run.
 */
using System.Linq;
using Rhino.DocObjects;
using Rhino.Geometry;
using Xunit;

namespace Tests
{
  /// <summary>Part 003: the planar Boolean tools and what the commands plug-in registers, from the host.</summary>
  [Collection("Host commands")]
  public class CommandsPlugInTests
  {
    /// <summary>
    /// Adds a planar square brep with its lower corner at (x, y) and sides of length size. The
    /// polyline repeats its first point to close the loop, and the brep is made at 0.001 tolerance.
    /// Returns the new object's id.
    /// </summary>
    static System.Guid Square(Rhino.RhinoDoc doc, double x, double y, double size)
    {
      var loop = new Polyline(new[] { new Point3d(x, y, 0), new Point3d(x + size, y, 0), new Point3d(x + size, y + size, 0), new Point3d(x, y + size, 0), new Point3d(x, y, 0) });
      return doc.Objects.AddBrep(Brep.CreatePlanarBreps(loop.ToPolylineCurve(), 0.001)[0]);
    }

    [Fact]
    public void PlanarUnionAndPlanarIntersectionReplaceTheOverlappingSquares()
    {
      using (var s = new CommandsTests.Session())
      {
        // Squares 0..2 and 1..3 overlap in a 1 by 1 square, so the union's area is 4 + 4 − 1 = 7.
        var a = Square(s.Doc, 0, 0, 2); var b = Square(s.Doc, 1, 1, 2);
        // The quoted empty string ends the selection after both ids. A single object left in the
        // document shows that both inputs were replaced.
        s.Run("PlanarUnion " + a + " " + b + " \"\"");
        var union = Assert.Single(s.Doc.Objects).Geometry as Brep;
        Assert.Equal(7.0, union.GetArea(), 6);

        // Squares 10..12 and 11..13 overlap from (11,1) to (12,2), an area of 1. The overlap is
        // picked out by its bounding box starting at x ≥ 10, which skips the earlier union.
        a = Square(s.Doc, 10, 0, 2); b = Square(s.Doc, 11, 1, 2);
        s.Run("PlanarIntersection " + a + " " + b);
        var overlap = s.Doc.Objects.Select(o => o.Geometry).OfType<Brep>().Single(g => g.GetBoundingBox(true).Min.X >= 10);
        Assert.Equal(1.0, overlap.GetArea(), 6);
        Assert.Equal(new Point3d(11, 1, 0), overlap.GetBoundingBox(true).Min);

        // Squares apart have no intersection: the originals stay.
        a = Square(s.Doc, 20, 0, 1); b = Square(s.Doc, 30, 0, 1);
        // Squares 20..21 and 30..31 do not touch, so the command ends as Nothing and square a is
        // still in the document.
        s.Run("PlanarIntersection " + a + " " + b);
        Assert.Contains("Command PlanarIntersection: Nothing", s.Text);
        Assert.NotNull(s.Doc.Objects.FindId(a));
      }
    }
    [Fact]
    public void NamedSelectionsSavesTheSelectionAndSelectsItAgainByName()
    {
      using (var s = new CommandsTests.Session())
      {
        var a = s.Doc.Objects.AddPoint(new Point3d(0, 0, 0));
        var b = s.Doc.Objects.AddPoint(new Point3d(1, 0, 0));
        // Saving with nothing selected logs that no selected objects were found.
        s.Run("-NamedSelections Save Empty");
        Assert.Contains("No selected objects found", s.Text);
        s.Doc.Objects.FindId(a).Select(true);
        // Only point a is selected when Corner is saved, so selecting Corner later must select a
        // and leave b unselected.
        s.Run("-NamedSelections Save Corner");
        s.Doc.Objects.UnselectAll();
        s.Run("-NamedSelections List");
        Assert.Contains("Corner", s.Text);
        s.Run("-NamedSelections Select Corner");
        Assert.True(s.Doc.Objects.FindId(a).IsSelected(false) > 0);
        Assert.Equal(0, s.Doc.Objects.FindId(b).IsSelected(false));

        // Interactive, the command opens the Named Selections panel of the document.
        s.Run("NamedSelections");
        var id = Commands.UI.NamedSelectionsPanel.PanelId;
        Assert.True(Rhino.UI.Panels.IsPanelVisible(id));
        // The panel is looked up by the document's runtime serial number, so it is this document's
        // instance.
        Assert.IsType<Commands.UI.NamedSelectionsPanel>(Rhino.UI.Panels.GetPanel(id, s.Doc.RuntimeSerialNumber));
      }
    }
    [Fact]
    public void NamedSelectionsDeletesBothSelectedRowsOfOneSelection()
    {
      using (var s = new CommandsTests.Session())
      {
        // Two objects saved in one selection appear as one parent row with two child rows.
        s.Doc.Objects.FindId(s.Doc.Objects.AddPoint(new Point3d(0, 0, 0))).Select(true);
        s.Doc.Objects.FindId(s.Doc.Objects.AddLine(new Point3d(1, 0, 0), new Point3d(2, 0, 0))).Select(true);
        s.Run("-NamedSelections Save Corner");
        s.Run("NamedSelections");
        var panel = Rhino.UI.Panels.GetPanel(Commands.UI.NamedSelectionsPanel.PanelId, s.Doc.RuntimeSerialNumber);
        // ViewModel is a non-public property, read by reflection.
        var vm = panel.GetType().GetProperty("ViewModel", System.Reflection.BindingFlags.Instance | System.Reflection.BindingFlags.NonPublic).GetValue(panel);
        var rows = (Eto.Forms.TreeGridItemCollection)Get(vm, "TreeGridCollection");
        var corner = Assert.Single(rows.OfType<Eto.Forms.TreeGridItem>());
        Assert.Equal(2, corner.Children.Count);

        // Both rows of the selection are deleted together: the selection goes with them.
        vm.GetType().GetProperty("SelectedItems").SetValue(vm, corner.Children.ToArray());
        Call(vm, "DeleteNamedSelectionButtonClick");
        Assert.Empty(rows);
      }
    }
    [Fact]
    public void NamedSelectionsReadTheirStoredArchiveAndRefuseAnyOtherType()
    {
      using (var s = new CommandsTests.Session())
      {
        s.Doc.Objects.FindId(s.Doc.Objects.AddPoint(new Point3d(0, 0, 0))).Select(true);
        s.Run("-NamedSelections Save Corner");
        // The Save run above is expected to have left the view model in the document's runtime
        // data. The factory passed here returns null. SaveSelections then fills ArchiveBytes.
        var saved = (Commands.ViewModels.NamedSelectionsViewModel)s.Doc.RuntimeData.GetValue(typeof(Commands.ViewModels.NamedSelectionsViewModel), d => null);
        saved.SaveSelections();

        // The archive the document stores reads back; one that holds another type is refused.
        var read = new Commands.ViewModels.NamedSelectionsViewModel(s.Doc.RuntimeSerialNumber) { ArchiveBytes = saved.ArchiveBytes };
        read.ReadSavedNamedSelectionArray();
        Assert.Single(read.TreeGridCollection);
        var other = new System.IO.MemoryStream();
        // A BinaryFormatter archive of a List<string> is a different type from the stored
        // selections, so reading it must throw SerializationException.
        new System.Runtime.Serialization.Formatters.Binary.BinaryFormatter().Serialize(other, new System.Collections.Generic.List<string> { "Corner" });
        read = new Commands.ViewModels.NamedSelectionsViewModel(s.Doc.RuntimeSerialNumber) { ArchiveBytes = other.ToArray() };
        Assert.Throws<System.Runtime.Serialization.SerializationException>(() => read.ReadSavedNamedSelectionArray());
      }
    }
    [Fact]
    public void ProtocolLinkAsksBeforeItDownloadsAndOpensTheLinkedFile()
    {
      using (var s = new CommandsTests.Session())
      {
        // A web page raises the link with the file to fetch: the user is asked first, and No fetches nothing.
        var file = new System.Uri(System.IO.Path.Combine(System.IO.Path.GetTempPath(), "linked.3dm")).AbsoluteUri;
        string asked = null;
        // Every dialog shown while the handler is attached is answered No, and its text is kept.
        System.EventHandler<Eto.Headless.ShowingEventArgs> answer = (sender, e) => { asked = e.Text; e.Result = Eto.Forms.DialogResult.No; };
        Eto.Headless.HeadlessPlatform.Showing += answer;
        try
        {
          var args = new Rhino.Runtime.NamedParametersEventArgs();
          args.Set("url", "rhino://file/open?url=" + file);
          Assert.True(Rhino.Runtime.HostUtils.ExecuteNamedCallback("ProtocolHandler", args));
        }
        finally { Eto.Headless.HeadlessPlatform.Showing -= answer; }
        Assert.Contains(file, asked);
      }
    }
    [Fact]
    public void LicensesPageListsNoLicenceWhileTheLicenceServiceRefuses()
    {
      using (var s = new CommandsTests.Session())
      {
        // The plug-in adds the page to the Options dialog through the view model.
        var vm = typeof(Commands.Commands.PointCommand).Assembly.GetType("Commands.ViewModels.LicenseOptionsViewModel");
        var pages = new System.Collections.Generic.List<Rhino.UI.OptionsDialogPage>();
        vm.GetMethod("OptionsDialogPages").Invoke(null, new object[] { pages });
        var page = Assert.Single(pages);
        Assert.Equal("Licenses", page.EnglishPageTitle);
        var panel = Assert.IsAssignableFrom<Eto.Forms.Panel>(page.PageControl);
        // After activation, the page's panel is expected to hold a label saying there are no
        // licenses to display.
        Assert.True(page.OnActivate(true));
        var labels = ((Eto.Forms.Container)panel.Content).Children.OfType<Eto.Forms.Label>().Select(l => l.Text);
        Assert.Contains("There are no licenses to display", labels);
      }
    }
    [Fact]
    public void SubDRevolvedPrimitivesAddControlNetsWithTheTypedCounts()
    {
      using (var s = new CommandsTests.Session())
      {
        // Returns the SubD of the most recently added SubD object, so each check reads the
        // primitive just made.
        SubD Last() => s.Doc.Objects.OfType<SubDObject>().Last().SubDGeometry;
        // Six faces around by two vertical gives 12 side faces, and CapStyle=3 adds 6 for each
        // cap: 12 + 6 + 6 = 24. With the base at the origin, the last number (2) becomes the top
        // at z = 2.
        s.Run("SubDCylinder VerticalFaces=2 AroundFaces=6 CapStyle=3 0,0,0 1 2");
        Assert.Equal(6 * 2 + 6 + 6, Last().FaceCount);
        Assert.True(Last().IsSolid);
        Assert.Equal(2.0, Last().GetBoundingBox(true).Max.Z, 9);

        // The cone is based at 5,0,0 with the values 1 and 3, and its top is expected at z = 3.
        s.Run("SubDCone VerticalFaces=2 AroundFaces=6 CapStyle=4 5,0,0 1 3");
        Assert.Equal(6 + 6 + 3, Last().FaceCount); // a quad row, a triangle row to the apex, a base of quads
        Assert.Equal(3.0, Last().GetBoundingBox(true).Max.Z, 9);

        // With 8 faces around and one vertical row, the total is 8 × 3 = 24: one side row plus 8
        // faces on each cap, matching the cylinder's cap count per face around.
        s.Run("SubDTruncatedCone VerticalFaces=1 AroundFaces=8 CapStyle=3 0,5,0 2 1 1");
        Assert.Equal(8 * 3, Last().FaceCount);

        // 4 by 8 gives 32 quads. Radii of 3 and 1 give an outer width of 2 × (3 + 1) = 8 along X.
        s.Run("SubDTorus VerticalFaces=4 AroundFaces=8 0,0,10 3 1");
        Assert.Equal(32, Last().FaceCount);
        Assert.Equal(8.0, Last().GetBoundingBox(true).Diagonal.X, 9);

        // The ellipsoid has radii 3, 2 and 1, so the box spans 6 along X and 2 along Z. Its 24
        // faces are four rows of six, counted as a row at each end plus the two rows between.
        s.Run("SubDEllipsoid VerticalFaces=4 AroundFaces=6 0,0,-10 3 2 1");
        var box = Last().GetBoundingBox(true);
        Assert.Equal(6 + 2 * 6 + 6, Last().FaceCount);
        Assert.Equal(6.0, box.Diagonal.X, 6);
        Assert.Equal(2.0, box.Diagonal.Z, 6);

        // A torus given 0 for the second value is refused, and the command ends as Cancel.
        s.Run("SubDTorus 0,0,0 0");
        Assert.Contains("Command SubDTorus: Cancel", s.Text);
      }
    }
    /// <summary>
    /// Get and Call reach public members by name, for types the test cannot name directly.
    /// </summary>
    static object Get(object o, string name) => o.GetType().GetProperty(name).GetValue(o);
    static object Call(object o, string name, params object[] args) => o.GetType().GetMethod(name).Invoke(o, args);

    /// <summary>The Annotation Styles page of Document Properties on the document, made active.</summary>
    static Rhino.UI.OptionsDialogPage StylesPage(Rhino.RhinoDoc doc)
    {
      // The internal page type is made with the document as its constructor argument. Its control
      // must be a Panel, and the page must accept activation before a test uses it.
      var type = typeof(Commands.Commands.PointCommand).Assembly.GetType("Commands.UI.AnnotationStyles.StylesOptionsDialogPage");
      var page = (Rhino.UI.OptionsDialogPage)System.Activator.CreateInstance(type, doc);
      Assert.IsAssignableFrom<Eto.Forms.Panel>(page.PageControl);
      Assert.True(page.OnActivate(true));
      return page;
    }

    /// <summary>Answers the next modal dialog of the given type with the action, while the body runs.</summary>
    static void Answering(string dialog, System.Action<Eto.Widget> answer, System.Action body)
    {
      // Only a dialog whose widget type name equals the given name is answered. Other dialogs
      // shown while the body runs are left alone.
      System.EventHandler<Eto.Headless.ShowingEventArgs> showing = (sender, e) => { if (e.Widget?.GetType().Name == dialog) answer(e.Widget); };
      Eto.Headless.HeadlessPlatform.Showing += showing;
      try { body(); }
      finally { Eto.Headless.HeadlessPlatform.Showing -= showing; }
    }

    /// <summary>
    /// The button is a public property of the dialog, found by the given name.
    /// </summary>
    static void Click(Eto.Widget dialog, string button) => ((Eto.Forms.Button)Get(dialog, button)).PerformClick();

    [Fact]
    public void AnnotationStylesPageMakesEditsAndDeletesAStyleOnApply()
    {
      using (var s = new CommandsTests.Session())
      {
        var page = StylesPage(s.Doc);
        var styles = Get(page, "StylesViewModel");

        // New: a copy of the current style under the typed name, in the document once applied.
        Answering("NewStyleDialog", d => { ((Eto.Forms.TextBox)Get(d, "NameTextBox")).Text = "Arch"; Click(d, "OkButton"); },
          () => Call(styles, "CreateNewStyle"));
        // The new style exists only in the page until OnApply writes it to the document.
        Assert.Null(s.Doc.DimStyles.FindName("Arch"));
        Assert.True(page.OnApply());
        var arch = s.Doc.DimStyles.FindName("Arch");
        Assert.NotNull(arch);

        // Edit: the style opens in a child page; its settings reach the table on Apply.
        var items = (System.Collections.IList)Get(styles, "AnnotationStyles");
        var style = items.Cast<object>().Single(i => (string)Get(i, "Name") == "Arch");
        // Selecting Arch and editing it adds exactly one child page, titled with the style's name.
        styles.GetType().GetProperty("SelectedObjects").SetValue(styles, new[] { style });
        Call(styles, "EditSelectedStyle");
        var child = Assert.Single(page.Children);
        Assert.Equal("Arch", child.LocalPageTitle);
        Assert.Equal("WindowsStylePanel", child.PageControl.GetType().Name);
        // A text height set on the page's item does not reach the table before OnApply. The
        // unchanged Id shows the style was edited in place rather than replaced.
        style.GetType().GetProperty("TextHeight").SetValue(style, 2.5);
        Assert.NotEqual(2.5, s.Doc.DimStyles.FindName("Arch").TextHeight);
        Assert.True(page.OnApply());
        Assert.Equal(2.5, s.Doc.DimStyles.FindName("Arch").TextHeight);
        Assert.Equal(arch.Id, s.Doc.DimStyles.FindName("Arch").Id);

        // Delete, confirmed: gone from the list at once, from the document on Apply.
        Answering("ConfirmDeleteDialog", d => Click(d, "OkButton"), () => Call(styles, "DeleteSelectedItems"));
        // Arch is still selected from the edit, so the confirmed delete removes it from the list
        // straight away.
        Assert.DoesNotContain(style, items.Cast<object>());
        Assert.True(page.OnApply());
        Assert.Null(s.Doc.DimStyles.FindName("Arch"));
      }
    }
    [Fact]
    public void AnnotationStylesPageKeepsUsedStylesUnlessTickedAndRefusesATakenName()
    {
      using (var s = new CommandsTests.Session())
      {
        // Used is added next to the document's existing style, giving two items, and a text object
        // uses it.
        s.Doc.DimStyles.Add("Used");
        s.Doc.Objects.AddText(TextEntity.Create("note", Plane.WorldXY, s.Doc.DimStyles.FindName("Used"), false, 0, 0));
        var page = StylesPage(s.Doc);
        var styles = Get(page, "StylesViewModel");
        var items = (System.Collections.IList)Get(styles, "AnnotationStyles");
        Assert.Equal(2, items.Count);

        // A new style may not take a name the document has: the dialog stays open with the error.
        string error = null;
        // The first OK with the taken name leaves the dialog open with Error set. The handler
        // reads Error and then cancels, so no item is added.
        Answering("NewStyleDialog", d =>
        {
          ((Eto.Forms.TextBox)Get(d, "NameTextBox")).Text = "Used";
          Click(d, "OkButton");
          error = (string)Get(d, "Error");
          Click(d, "CancelButton");
        }, () => Call(styles, "CreateNewStyle"));
        Assert.Equal("An annotation style with this name already exists.", error);
        Assert.Equal(2, items.Count);

        // A style an annotation uses is deleted only when ticked in the confirmation.
        var used = items.Cast<object>().Single(i => (string)Get(i, "Name") == "Used");
        styles.GetType().GetProperty("SelectedObjects").SetValue(styles, new[] { used });
        // Confirming without ticking the in-use box keeps Used in the list. The next confirmation
        // ticks the one in-use check box, and that delete goes through.
        Answering("ConfirmDeleteDialog", d => Click(d, "OkButton"), () => Call(styles, "DeleteSelectedItems"));
        Assert.Contains(used, items.Cast<object>());
        Answering("ConfirmDeleteDialog", d =>
        {
          ((System.Collections.Generic.IEnumerable<Eto.Forms.CheckBox>)Get(d, "InUseCheckBoxes")).Single().Checked = true;
          Click(d, "OkButton");
        }, () => Call(styles, "DeleteSelectedItems"));
        Assert.DoesNotContain(used, items.Cast<object>());
        Assert.True(page.OnApply());
        Assert.Null(s.Doc.DimStyles.FindName("Used"));
        // After apply, only the style the document started with is left.
        Assert.Equal(1, s.Doc.DimStyles.ActiveCount);
      }
    }
    static string YakFile(string folder, string name, string version)
    {
      // The file name carries the name, version and the distribution tag that the install returns
      // as its last output. The archive holds only a manifest.yml with name and version lines.
      var path = System.IO.Path.Combine(folder, name + "-" + version + "-rh8_0-any.yak");
      // The nested using blocks close the writer and then the archive, so the file is complete
      // before its path is returned.
      using (var zip = System.IO.Compression.ZipFile.Open(path, System.IO.Compression.ZipArchiveMode.Create))
      using (var writer = new System.IO.StreamWriter(zip.CreateEntry("manifest.yml").Open()))
        writer.Write("name: " + name + "\nversion: " + version + "\n");
      return path;
    }

    [Fact]
    public void PackageManagerInstallsAPackageFileAndCleansUpTheOlderVersion()
    {
      // This test uses no session: the package manager methods are static and are called through
      // reflection.
      var manager = typeof(Commands.Commands.PointCommand).Assembly.GetType("Commands.Commands.PackageManager");
      var temp = System.IO.Directory.CreateDirectory(System.IO.Path.Combine(System.IO.Path.GetTempPath(), System.IO.Path.GetRandomFileName())).FullName;
      // Each installed version lands in its own subfolder under the auto-install folder and the
      // package name.
      var installedFolder = System.IO.Path.Combine(Rhino.Runtime.HostUtils.AutoInstallPlugInFolder(true), "c7demo-pkg");
      try
      {
        // InstallPackageFromFile has one return value and four out parameters. Invoke writes the
        // outs back into the array it was given, so a new array collects the return value followed
        // by those four outs.
        object[] Install(string file)
        {
          var args = new object[] { file, null, null, null, null };
          args = new object[] { manager.GetMethod("InstallPackageFromFile").Invoke(null, args), args[1], args[2], args[3], args[4] };
          return args;
        }
        var rc = Install(YakFile(temp, "c7demo-pkg", "1.2.0"));
        // For 1.2.0 the five values are true, the name, true, the name again and the distribution
        // tag.
        Assert.Equal(new object[] { true, "c7demo-pkg", true, "c7demo-pkg", "rh8_0-any" }, rc);
        Assert.True(System.IO.File.Exists(System.IO.Path.Combine(installedFolder, "1.2.0", "manifest.yml")));
        // The older 1.1.0 also installs, so two version folders exist until the cleanup.
        Assert.Equal(true, Install(YakFile(temp, "c7demo-pkg", "1.1.0"))[0]);

        // A file that is not a package is refused.
        var text = System.IO.Path.Combine(temp, "notes.txt");
        System.IO.File.WriteAllText(text, "x");
        Assert.Equal(false, Install(text)[0]);

        // CleanUpPackages leaves only the newest version's folder, 1.2.0.
        manager.GetMethod("CleanUpPackages").Invoke(null, null);
        Assert.Equal(new[] { "1.2.0" }, System.IO.Directory.GetDirectories(installedFolder).Select(System.IO.Path.GetFileName));
      }
      finally
      {
        System.IO.Directory.Delete(temp, true);
        // The installed folder is outside the temp folder, so it is deleted on its own, and only
        // if the install created it.
        if (System.IO.Directory.Exists(installedFolder)) System.IO.Directory.Delete(installedFolder, true);
      }
    }
    [Fact]
    public void InsertPlacesTheBlockScriptedOrItsObjectsFromTheDialog()
    {
      using (var s = new CommandsTests.Session())
      {
        // The block Box holds a unit box from (0,0,0) to (1,1,1), with its base point at the
        // origin.
        s.Doc.InstanceDefinitions.Add("Box", "a unit box", Point3d.Origin, new GeometryBase[] { new Box(Plane.WorldXY, new Interval(0, 1), new Interval(0, 1), new Interval(0, 1)).ToBrep() });

        // Scripted: the block's name and the insertion point are typed.
        s.Run("-Insert Box 5,0,0");
        // The single document object is the instance, placed at the typed point 5,0,0.
        var instance = Assert.IsType<InstanceObject>(Assert.Single(s.Doc.Objects));
        Assert.Equal("Box", instance.InstanceDefinition.Name);
        Assert.Equal(new Point3d(5, 0, 0), instance.InsertionPoint);

        // An unknown block name is reported by name, and the command ends as Failure.
        s.Run("-Insert Missing");
        Assert.Contains("Block \"Missing\" not found.", s.Text);
        Assert.Contains("Command Insert: Failure", s.Text);

        // Interactive: the dialog's choices (objects, at a typed point, twice the size).
        System.EventHandler<Eto.Headless.ShowingEventArgs> ok = (sender, e) =>
        {
          // Only the command dialog is answered. Its DataContext shows the block's name and
          // description. InsertAs is set by parsing "Objects" into the property's own enum type.
          if (!(e.Widget is Rhino.UI.Forms.CommandDialog dialog)) return;
          var model = dialog.DataContext;
          Assert.Equal("Box", Get(model, "BlockName"));
          Assert.Equal("a unit box", Get(model, "BlockDescription"));
          var insertAs = model.GetType().GetProperty("InsertAs");
          insertAs.SetValue(model, System.Enum.Parse(insertAs.PropertyType, "Objects"));
          // With PromptInsertionPoint off, the typed point is used, with Y = 10. ScaleX 2 turns
          // out to scale all three axes: the unit box becomes (0,10,0) to (2,12,2).
          model.GetType().GetProperty("PromptInsertionPoint").SetValue(model, false);
          model.GetType().GetProperty("InsertionPointY").SetValue(model, 10.0);
          model.GetType().GetProperty("ScaleX").SetValue(model, 2.0);
          dialog.OkButton.PerformClick();
        };
        Eto.Headless.HeadlessPlatform.Showing += ok;
        try { s.Run("Insert"); }
        finally { Eto.Headless.HeadlessPlatform.Showing -= ok; }
        // Inserting as objects leaves the box itself rather than an instance.
        var copy = Assert.Single(s.Doc.Objects, o => !(o is InstanceObject));
        var box = copy.Geometry.GetBoundingBox(true);
        Assert.Equal(new Point3d(0, 10, 0), box.Min);
        Assert.Equal(new Point3d(2, 12, 2), box.Max);
      }
    }
    [Fact]
    public void BlockPropertiesDialogRefusesATakenNameAndWritesTheChoicesBack()
    {
      using (var s = new CommandsTests.Session())
      {
        s.Doc.InstanceDefinitions.Add("Box", "", Point3d.Origin, new GeometryBase[] { new Point(Point3d.Origin) });
        var asm = typeof(Commands.Commands.PointCommand).Assembly;
        // The arguments object is made by reflection with the document and BlockName Box. Its
        // non-public native pointer is passed to the hook delegate as the second argument, after
        // IntPtr.Zero.
        var argsType = asm.GetType("Commands.Commands.InsertCommandArguments");
        var args = System.Activator.CreateInstance(argsType);
        argsType.GetProperty("DocumentId").SetValue(args, s.Doc.RuntimeSerialNumber);
        argsType.GetProperty("BlockName").SetValue(args, "Box");
        var pointer = (System.IntPtr)argsType.GetProperty("NonConstPointer", System.Reflection.BindingFlags.Instance | System.Reflection.BindingFlags.NonPublic).GetValue(args);
        // The hook is a non-public static field that holds the window delegate.
        var hook = (System.Delegate)asm.GetType("Commands.Commands.ShowBlockProperties").GetField("ShowBlockPropertiesWindow", System.Reflection.BindingFlags.Static | System.Reflection.BindingFlags.NonPublic).GetValue(null);

        var errors = new System.Collections.Generic.List<string>();
        System.EventHandler<Eto.Headless.ShowingEventArgs> answer = (sender, e) =>
        {
          if (e.Widget == null) { errors.Add(e.Text); return; } // the message box
          if (!(e.Widget is Rhino.UI.Forms.CommandDialog dialog)) return;
          var model = dialog.DataContext;
          // After the refused OK, the handler changes the name to Part and the update type to
          // Linked, and a second OK closes the dialog.
          dialog.OkButton.PerformClick(); // "Box" is taken: the dialog stays
          model.GetType().GetProperty("BlockName").SetValue(model, "Part");
          model.GetType().GetProperty("UpdateType").SetValue(model, InstanceDefinitionUpdateType.Linked);
          dialog.OkButton.PerformClick();
        };
        Eto.Headless.HeadlessPlatform.Showing += answer;
        int rc;
        try { rc = (int)hook.DynamicInvoke(System.IntPtr.Zero, pointer); }
        finally { Eto.Headless.HeadlessPlatform.Showing -= answer; }
        Assert.Equal((int)Rhino.Commands.Result.Success, rc);
        // Exactly one message box is expected: the one about the taken name.
        Assert.Equal(new[] { "A block named \"Box\" already exists." }, errors);
        // The dialog's choices are written back into the arguments object, where they are read
        // here.
        Assert.Equal("Part", argsType.GetProperty("BlockName").GetValue(args));
        Assert.Equal(InstanceDefinitionUpdateType.Linked, argsType.GetProperty("UpdateType").GetValue(args));
        ((System.IDisposable)args).Dispose();
      }
    }
    [Fact]
    public void EditOptionsListsTheSettingsAndStoresAnEditedValueInItsType()
    {
      using (var s = new CommandsTests.Session())
      {
        // A child section under the application settings holds an integer Width of 5. -EditOptions
        // lists it as section.key = value.
        var section = Rhino.PersistentSettings.RhinoAppSettings.AddChild("EditOptionsProbe");
        section.SetInteger("Width", 5);
        s.Run("-EditOptions");
        Assert.Contains("EditOptionsProbe.Width = 5", s.Text);

        // The Advanced page's model: found by search, edited in place.
        var vm = System.Activator.CreateInstance(typeof(Commands.Commands.PointCommand).Assembly.GetType("Commands.ViewModels.EditOptionsViewModel"));
        Assert.True((bool)Call(vm, "OnActivate", true));
        // The search is typed in lower case and still finds the mixed-case section, which yields
        // exactly one setting.
        vm.GetType().GetProperty("SearchText").SetValue(vm, "editoptionsprobe");
        var setting = Assert.Single(((System.Collections.IEnumerable)Get(vm, "Settings")).Cast<object>());
        var value = setting.GetType().GetProperty("Value");
        // Setting the value as the text "7" stores the integer 7, keeping the setting's integer
        // type.
        value.SetValue(setting, "7");
        Assert.Equal(7, section.GetInteger("Width"));
        value.SetValue(setting, "wide"); // not an integer: refused
        // The refused text leaves the shown value at "7", and the stored integer stays 7.
        Assert.Equal("7", value.GetValue(setting));
        Assert.Equal(7, section.GetInteger("Width"));
        // The probe section is removed so it does not appear in other tests.
        Rhino.PersistentSettings.RhinoAppSettings.DeleteChild("EditOptionsProbe");
      }
    }
    [Fact]
    public void RebuildDialogSetsThePointCountOfTheCommandsOptions()
    {
      using (var s = new CommandsTests.Session())
      {
        // Twelve points on a sine curve, at degree 3, give an input point count range of 12 to 12.
        var curve = NurbsCurve.CreateFromPoints(Enumerable.Range(0, 12).Select(i => new Point3d(i, System.Math.Sin(i), 0)), 3);
        var options = new RebuildCurveOptions(s.Doc, new Curve[] { curve });
        Assert.Equal(new[] { 12, 12 }, options.InputPointCountRange);
        var args = new Rhino.Runtime.NamedParametersEventArgs();
        // The options reach the dialog through their native pointer under "options". The static
        // ShowDialog reads them from the named parameters.
        args.Set("options", options.NonConstPointer());
        var dialogType = typeof(Commands.Commands.PointCommand).Assembly.GetType("Commands.UI.RebuildCurveDialog");

        System.EventHandler<Eto.Headless.ShowingEventArgs> answer = (sender, e) =>
        {
          if (!(e.Widget is Eto.Forms.Dialog dialog)) return;
          // The first numeric box in the dialog's content is the point count. It is set to 6 and
          // the default button accepts the dialog.
          var pointCount = ((Eto.Forms.Container)dialog.Content).Children.OfType<Rhino.UI.Controls.NumericUpDownWithUnitParsing>().First();
          pointCount.Value = 6;
          ((Eto.Forms.Button)dialog.DefaultButton).PerformClick();
        };
        Eto.Headless.HeadlessPlatform.Showing += answer;
        try { dialogType.GetMethod("ShowDialog").Invoke(null, new object[] { null, args }); }
        finally { Eto.Headless.HeadlessPlatform.Showing -= answer; }
        // The dialog stores its result under "result" as the integer value of Result.Success, and
        // the options now hold 6 points.
        Assert.True(args.TryGetInt("result", out var result));
        Assert.Equal((int)Rhino.Commands.Result.Success, result);
        Assert.Equal(6, options.PointCount);
      }
    }
    [Fact]
    public void AddMissingBlockAttributeKeysGivesInstancesTheirBlocksAttributeKeys()
    {
      using (var s = new CommandsTests.Session())
      {
        // The text's field names the key Part and carries P-1, which becomes the key's value on an
        // instance.
        var text = TextEntity.Create("%<BlockAttributeText(\"Part\", \"Part number\", \"P-1\")>%", Plane.WorldXY, null, false, 0, 0);
        var index = s.Doc.InstanceDefinitions.Add("Tag", "", Point3d.Origin, new GeometryBase[] { text });
        var a = s.Doc.Objects.AddInstanceObject(index, Transform.Identity);
        var b = s.Doc.Objects.AddInstanceObject(index, Transform.Translation(5, 0, 0));
        // Only instance a is picked, so b stays without Part and one key is reported added.
        s.Run("AddMissingBlockAttributeKeys " + a + " \"\"");
        Assert.Equal("P-1", s.Doc.Objects.FindId(a).Attributes.GetUserString("Part"));
        Assert.Null(s.Doc.Objects.FindId(b).Attributes.GetUserString("Part"));
        Assert.Contains("One field key added", s.Text);

        // The named callback the host calls for every instance of a block.
        var args = new Rhino.Runtime.NamedParametersEventArgs();
        // The callback is given the document's serial number and the block definition's id. It
        // reports fieldsAdded as 1, because only b still lacked the key.
        args.Set("doc", s.Doc.RuntimeSerialNumber);
        args.Set("idefId", s.Doc.InstanceDefinitions[index].Id);
        Assert.True(Rhino.Runtime.HostUtils.ExecuteNamedCallback("AddMissingBlockAttributeKeys", args));
        Assert.True(args.TryGetInt("fieldsAdded", out var added));
        Assert.Equal(1, added);
        Assert.Equal("P-1", s.Doc.Objects.FindId(b).Attributes.GetUserString("Part"));

        // Running the command on a again finds nothing missing, so it ends as Nothing.
        s.Run("AddMissingBlockAttributeKeys " + a + " \"\"");
        Assert.Contains("No missing field keys found", s.Text);
        Assert.Contains("Command AddMissingBlockAttributeKeys: Nothing", s.Text);
      }
    }
    [Fact]
    public void SelHatchPatternSelectsHatchesByTypedNameOrByTheDialogsCheckedPattern()
    {
      using (var s = new CommandsTests.Session())
      {
        Hatch Square(double x, string pattern)
        {
          var loop = new Polyline(new[] { new Point3d(x, 0, 0), new Point3d(x + 1, 0, 0), new Point3d(x + 1, 1, 0), new Point3d(x, 1, 0), new Point3d(x, 0, 0) });
          // Makes a 1 by 1 hatch at x with the named pattern, rotation 0, scale 1 and tolerance
          // 0.001.
          return Hatch.Create(loop.ToPolylineCurve(), s.Doc.HatchPatterns.FindName(pattern).Index, 0, 1, 0.001)[0];
        }
        var grid = s.Doc.Objects.AddHatch(Square(0, "Grid"));
        var grid60 = s.Doc.Objects.AddHatch(Square(2, "Grid60"));
        var solid = s.Doc.Objects.AddHatch(Square(4, "Solid"));
        // An object counts as selected when IsSelected(false) is greater than 0.
        bool Selected(System.Guid id) => s.Doc.Objects.FindId(id).IsSelected(false) > 0;

        // Typed names are wildcards: "grid*" takes Grid and Grid60, not Solid.
        s.Run("-SelHatchPattern grid*");
        Assert.True(Selected(grid) && Selected(grid60));
        Assert.False(Selected(solid));
        // The selection is cleared so the dialog's choice can be checked on its own.
        s.Doc.Objects.UnselectAll();

        // Interactive: the checked pattern of the dialog.
        System.EventHandler<Eto.Headless.ShowingEventArgs> answer = (sender, e) =>
        {
          if (!(e.Widget is Rhino.UI.Forms.CommandDialog dialog)) return;
          var view = ((Eto.Forms.Container)dialog.Content).Children.OfType<Rhino.UI.Controls.HatchGridView>().Single();
          // Checking Solid enables the default button. OK then selects only the Solid hatch.
          view.HatchCollection.Single(h => h.Name == "Solid").Checked = true;
          Assert.True(dialog.DefaultButton.Enabled);
          dialog.OkButton.PerformClick();
        };
        Eto.Headless.HeadlessPlatform.Showing += answer;
        try { s.Run("SelHatchPattern"); }
        finally { Eto.Headless.HeadlessPlatform.Showing -= answer; }
        Assert.True(Selected(solid));
        Assert.False(Selected(grid) || Selected(grid60));
      }
    }

    /// <summary>
    /// Loads the PDF export plug-in's assembly only when FilePdf.Create returns null. It then gives
    /// the document a path and name in a new temp folder, adds one line, and returns that folder.
    /// </summary>
    static string PrintFolder(CommandsTests.Session s)
    {
      // PDF pages are written by the PDF export plug-in.
      if (Rhino.FileIO.FilePdf.Create() == null)
        s.Registry.LoadAssembly(typeof(ExportPDF.ExportPdfPlugIn).Assembly, s.Output);
      var doc = s.Doc;
      var folder = System.IO.Path.Combine(System.IO.Path.GetTempPath(), "print-" + System.Guid.NewGuid().ToString("N"));
      System.IO.Directory.CreateDirectory(folder);
      doc.Path = System.IO.Path.Combine(folder, "model.3dm");
      doc.Name = "model.3dm";
      doc.Objects.AddLine(new Point3d(0, 0, 0), new Point3d(10, 10, 0));
      return folder;
    }

    [Fact]
    public void ScriptedPrintWritesThePdfBesideTheModelOnEnter()
    {
      using (var s = new CommandsTests.Session())
      {
        var pdf = System.IO.Path.Combine(PrintFolder(s), "model.pdf");
        // The host's -Print raises the plug-in's scripted print callback. Enter at the Print prompt
        // takes its Go default (the PDF printer), Enter at the file name its default: beside the model.
        System.Console.SetIn(new System.IO.StringReader("\n\n"));
        s.Run("-Print");
        Assert.Contains("Command Print: Success", s.Text);
        Assert.Contains("File saved successfully " + pdf, s.Text);
        // The written file must start with the PDF header.
        Assert.StartsWith("%PDF", System.IO.File.ReadAllText(pdf));
      }
    }

    [Fact]
    public void PrintDialogCallbackFailsWithoutADocumentAndPrintsTheAcceptedDialog()
    {
      using (var s = new CommandsTests.Session())
      using (var args = new Rhino.Runtime.NamedParametersEventArgs())
      {
        // With a null first argument there is no document, and the callback writes Failure to
        // "result".
        Commands.Commands.PrintDialogCallback.ShowPrintDialog(null, args);
        Assert.True(args.TryGetInt("result", out int result));
        Assert.Equal((int)Rhino.Commands.Result.Failure, result);

        // The host's Print raises the plug-in's print dialog callback with the active document.
        var pdf = System.IO.Path.Combine(PrintFolder(s), "model.pdf");
        // No Showing handler is attached here, yet Print is expected to succeed and write
        // model.pdf beside the model.
        s.Run("Print");
        Assert.Contains("Command Print: Success", s.Text);
        Assert.True(System.IO.File.Exists(pdf));
      }
    }
  }
}
