/*
 * Tests the commands plug-in instance that the host creates: its commands, panels, options,
 * document and object pages, named callbacks, and the Linetypes, Hatch and Section Styles document
 * pages. Helpers find a document page by its English title, take the page control's DataContext as
 * its view model, and read item names from that model's collections by reflection. Page tests
 * change the page's working list through imports or deletes and then call OnApply, which writes
 * the changes to the document before the document is checked. Modal dialogs are answered by
 * handlers on HeadlessPlatform.Showing, and each handler is removed in a finally block so that a
 * later test never gets it.
 */
using System;
using System.Collections;
using System.IO;
using System.Linq;
using Eto.Headless;
using Rhino.DocObjects;
using Xunit;

namespace Tests
{
  /// <summary>Part 003: the commands plug-in class as the host creates it, and its linetype, hatch and section style pages.</summary>
  [Collection("Host commands")]
  public class CommandsPlugInClassTests
  {
    /// <summary>
    /// The one plug-in instance made by the host. Every helper and test in this class reads it.
    /// </summary>
    static Commands.CommandsPlugIn PlugIn => Commands.CommandsPlugIn.Instance;

    /// <summary>
    /// Single throws if the plug-in offers no page, or more than one page, with that title.
    /// </summary>
    static Rhino.UI.OptionsDialogPage DocumentPage(Rhino.RhinoDoc doc, string englishTitle) =>
      PlugIn.GetDocumentPropertiesDialogPages(doc).Single(p => p.EnglishPageTitle == englishTitle);

    /// <summary>
    /// The page control's DataContext is the view model that the page binds to.
    /// </summary>
    static object ViewModelOf(object pageControl) => ((Eto.Forms.Control)pageControl).DataContext;

    /// <summary>
    /// Reads the named collection property, then each item's Name property, keeping the
    /// collection's order. Both reads go through reflection, so this works for any view model type.
    /// </summary>
    static string[] Names(object viewModel, string collection) =>
      ((IEnumerable)viewModel.GetType().GetProperty(collection).GetValue(viewModel)).Cast<object>()
        .Select(i => (string)i.GetType().GetProperty("Name").GetValue(i)).ToArray();

    [Fact]
    public void HostCreatesThePlugInWithItsPanelsPagesAndNamedCallbacks()
    {
      using (var s = new CommandsTests.Session())
      {
        Assert.NotNull(PlugIn);
        Assert.Contains(PlugIn.GetCommands(), c => c.EnglishName == "Point" && c.PlugIn == PlugIn);
        // Panels are checked by fixed ids: the first only for registration, the second for its
        // caption.
        Assert.True(Rhino.UI.Panels.IsPanelRegistered(new Guid("C6B746A6-A98E-43FE-8B7F-015A39C2E4B4")));
        Assert.Equal("Calculator", Rhino.UI.Panels.GetCaption(new Guid("B27F1896-9CA7-459b-9D76-CFA509F61BFB")));

        var options = PlugIn.GetOptionsDialogPages().Select(p => p.EnglishPageTitle).ToArray();
        Assert.Contains("Advanced", options);
        Assert.Contains("Licenses", options);
        var document = PlugIn.GetDocumentPropertiesDialogPages(s.Doc).Select(p => p.EnglishPageTitle).ToArray();
        Assert.Contains("Document User Text", document);
        Assert.Contains("Linetypes", document);
        Assert.Contains("Hatch", document);
        Assert.Contains("Section Styles", document);
        Assert.Contains("UserStringsObjectPropertiesPage", PlugIn.GetObjectPropertiesPages().Select(p => p.GetType().Name));

        // A named callback the plug-in registers: the continuity pictures of the Patch command.
        var args = new Rhino.Runtime.NamedParametersEventArgs();
        // The callback gets continuity 2 and returns an SVG string under the "rc" key.
        args.Set("continuity", 2);
        Assert.True(Rhino.Runtime.HostUtils.ExecuteNamedCallback("GetContinuitySvgString", args));
        Assert.True(args.TryGetString("rc", out var svg) && svg.Contains("<svg"));
      }
    }

    [Fact]
    public void LinetypesPageOpensOnTheDocumentsLinetypes()
    {
      using (var s = new CommandsTests.Session())
      {
        // Rail is added before the page is requested and must appear in the page's list, which
        // shows the page reads the document's linetypes.
        s.Doc.Linetypes.Add(new Linetype { Name = "Rail" });
        var page = DocumentPage(s.Doc, "Linetypes");
        var vm = ViewModelOf(page.PageControl);
        Assert.Contains("Rail", Names(vm, "LineTypeCollection"));
        Assert.True(page.OnActivate(true));
      }
    }

    [Fact]
    public void HatchPageOpensOnTheDocumentsHatchPatterns()
    {
      using (var s = new CommandsTests.Session())
      {
        // A Lines pattern with one hatch line at angle 0 through the origin, repeated at the
        // offset (0,1). Solid is expected in the list beside it without being added here.
        var cross = new HatchPattern { Name = "Cross", FillType = HatchPatternFillType.Lines };
        cross.AddHatchLine(new HatchLine(0, Rhino.Geometry.Point2d.Origin, new Rhino.Geometry.Vector2d(0, 1), null));
        s.Doc.HatchPatterns.Add(cross);
        var page = DocumentPage(s.Doc, "Hatch");
        var vm = ViewModelOf(page.PageControl);
        var names = Names(vm, "HatchCollection");
        Assert.Contains("Cross", names);
        Assert.Contains("Solid", names);
      }
    }
  
    /// <summary>
    /// Section style Cut uses the Cross pattern. Deleting Cross in the page and then applying must
    /// raise a Modified event for Cut's index and point Cut's hatch at Solid.
    /// </summary>
    [Fact]
    public void DeletingAHatchPatternOfASectionStyleWritesTheStyleOnSolidOnApply()
    {
      using (var s = new CommandsTests.Session())
      {
        var cross = new HatchPattern { Name = "Cross", FillType = HatchPatternFillType.Lines };
        cross.AddHatchLine(new HatchLine(0, Rhino.Geometry.Point2d.Origin, new Rhino.Geometry.Vector2d(0, 1), null));
        var style = s.Doc.SectionStyles.Add(new SectionStyle { Name = "Cut", HatchIndex = s.Doc.HatchPatterns.Add(cross) });
        var page = DocumentPage(s.Doc, "Hatch");
        var panel = page.PageControl;
        // The grid is a private field, read by reflection. The pattern selected in it is what the
        // private delete method removes.
        var grid = (Rhino.UI.Controls.HatchGrid)panel.GetType().GetField("m_hatch_grid", System.Reflection.BindingFlags.NonPublic | System.Reflection.BindingFlags.Instance).GetValue(panel);
        grid.SelectedPattern = s.Doc.HatchPatterns.FindName("Cross");
        // A Showing event with no widget is a message box. Answering Yes confirms the delete.
        EventHandler<ShowingEventArgs> yes = (sender, e) => { if (e.Widget == null) e.Result = Eto.Forms.DialogResult.Yes; };
        HeadlessPlatform.Showing += yes;
        try { panel.GetType().GetMethod("DeleteSelectedHatchItems", System.Reflection.BindingFlags.NonPublic | System.Reflection.BindingFlags.Instance).Invoke(panel, null); }
        finally { HeadlessPlatform.Showing -= yes; }
        // The value starts at -1, so if no Modified event arrives, the comparison with the style
        // index fails.
        int modified = -1;
        EventHandler<Rhino.DocObjects.Tables.SectionStyleTableEventArgs> changed = (sender, e) => { if (e.EventType == Rhino.DocObjects.Tables.SectionStyleTableEventType.Modified) modified = e.Index; };
        Rhino.RhinoDoc.SectionStyleTableEvent += changed;
        try { Assert.True(page.OnApply()); }
        finally { Rhino.RhinoDoc.SectionStyleTableEvent -= changed; }
        Assert.Equal(style, modified);
        Assert.Equal(s.Doc.HatchPatterns.FindName("Solid").Index, s.Doc.SectionStyles.FindIndex(style).HatchIndex);
      }
    }

    /// <summary>
    /// Takes the first Button with that text among the direct children of the window's content.
    /// </summary>
    static void Click(Eto.Forms.Window window, string text) =>
      ((Eto.Forms.Container)window.Content).Children.OfType<Eto.Forms.Button>().First(b => b.Text == text).PerformClick();

    /// <summary>
    /// Runs the action while answering each modal dialog in turn. An open-file dialog gets the file
    /// as both FileName and Filenames, then Ok. A command dialog is accepted through its OK button.
    /// Any other dialog with content is treated as the name-clash prompt: its label texts are
    /// joined with "|" and passed to conflict, and the button whose text is conflictAnswer is
    /// clicked. A message box has no widget and is left alone here.
    /// </summary>
    static void Drive(Action run, string file, string conflictAnswer, Action<string> conflict)
    {
      EventHandler<ShowingEventArgs> drive = (sender, e) =>
      {
        if (e.Widget is Eto.Forms.OpenFileDialog f)
        {
          e.Handler.Set("FileName", file);
          e.Handler.Set("Filenames", new[] { file });
          e.Result = Eto.Forms.DialogResult.Ok;
        }
        else if (e.Widget is Rhino.UI.Forms.CommandDialog d)
          d.OkButton.PerformClick();
        else if (e.Widget is Eto.Forms.Dialog c && c.Content != null)
        {
          conflict(string.Join("|", ((Eto.Forms.Container)c.Content).Children.OfType<Eto.Forms.Label>().Select(l => l.Text)));
          Click(c, conflictAnswer);
        }
      };
      HeadlessPlatform.Showing += drive;
      try { run(); }
      finally { HeadlessPlatform.Showing -= drive; }
    }

    [Fact]
    public void LinetypeImportAddsTheFilesNewLinetypesAndKeepsAClashingOneOnNo()
    {
      using (var s = new CommandsTests.Session())
      {
        var rail = new Linetype { Name = "Rail" };
        rail.SetSegments(new[] { 1.0, -1.0 });
        s.Doc.Linetypes.Add(rail);
        var file = Path.Combine(Path.GetTempPath(), "linetypes-" + Guid.NewGuid().ToString("N") + ".lin");
        // Each "*Name,description" line is followed by an "A," line of segment lengths. Positive
        // numbers are dashes and negative numbers are gaps. Rail clashes with the document's Rail
        // (1, -1), while Sleeper is new.
        File.WriteAllText(file, "*Rail,other rails\nA,4,-2\n*Sleeper,ties\nA,0.5,-0.5\n");
        var page = DocumentPage(s.Doc, "Linetypes");
        var vm = ViewModelOf(page.PageControl);
        string conflict = null;
        // ImportButtonCommand takes one argument, passed here as null.
        Drive(() => vm.GetType().GetMethod("ImportButtonCommand").Invoke(vm, new object[] { null }), file, "No", text => conflict = text);
        Assert.Contains("Rail", conflict);
        Assert.Contains("Sleeper", Names(vm, "LineTypeCollection"));
        Assert.True(page.OnApply());
        // PatternString(true) lists the segments separated by commas. Sleeper's "0.5, -0.5" comes
        // from the file, and Rail keeps its own "1, -1" because the clash was answered No.
        Assert.Equal("0.5, -0.5", s.Doc.Linetypes.FindName("Sleeper").PatternString(true));
        Assert.Equal("1, -1", s.Doc.Linetypes.FindName("Rail").PatternString(true));
        File.Delete(file);
      }
    }

    [Fact]
    public void LinetypeImportReplacingAClashingLinetypeChangesThatLinetypeOnApply()
    {
      using (var s = new CommandsTests.Session())
      {
        var rail = new Linetype { Name = "Rail" };
        rail.SetSegments(new[] { 1.0, -1.0 });
        s.Doc.Linetypes.Add(rail);
        var file = Path.Combine(Path.GetTempPath(), "linetypes-" + Guid.NewGuid().ToString("N") + ".lin");
        File.WriteAllText(file, "*Rail,other rails\nA,4,-2\n");
        var page = DocumentPage(s.Doc, "Linetypes");
        var vm = ViewModelOf(page.PageControl);
        // Answering Yes to the clash replaces Rail, so after apply its pattern is the file's "4,
        // -2".
        Drive(() => vm.GetType().GetMethod("ImportButtonCommand").Invoke(vm, new object[] { null }), file, "Yes", text => { });
        Assert.True(page.OnApply());
        Assert.Equal("4, -2", s.Doc.Linetypes.FindName("Rail").PatternString(true));
        File.Delete(file);
      }
    }

    [Fact]
    public void DeletingTwoUsedLinetypesSetsTheObjectsOfBothByLayerOnApply()
    {
      using (var s = new CommandsTests.Session())
      {
        // Each name gets its own linetype and a line that takes its linetype from the object, so
        // both linetypes are in use when they are deleted.
        var ids = new[] { "Dots", "Dashes" }.Select(name =>
        {
          var lt = new Linetype { Name = name };
          lt.SetSegments(new[] { 1.0, -1.0 });
          var attributes = new ObjectAttributes { LinetypeIndex = s.Doc.Linetypes.Add(lt), LinetypeSource = ObjectLinetypeSource.LinetypeFromObject };
          return s.Doc.Objects.AddLine(new Rhino.Geometry.Line(0, 0, 0, 1, 0, 0), attributes);
        }).ToArray();
        var page = DocumentPage(s.Doc, "Linetypes");
        var vm = ViewModelOf(page.PageControl);
        // The delete confirmation is a message box, answered Yes for each of the two deletes.
        EventHandler<ShowingEventArgs> yes = (sender, e) => { if (e.Widget == null) e.Result = Eto.Forms.DialogResult.Yes; };
        HeadlessPlatform.Showing += yes;
        try
        {
          foreach (var name in new[] { "Dots", "Dashes" })
          {
            // The index is looked up again on each pass, so the second lookup uses the list as it
            // stands after the first delete.
            vm.GetType().GetProperty("SelectedGridViewIndex").SetValue(vm, Array.IndexOf(Names(vm, "LineTypeCollection"), name));
            vm.GetType().GetMethod("DeleteButtonCommand").Invoke(vm, null);
          }
        }
        finally { HeadlessPlatform.Showing -= yes; }
        Assert.True(page.OnApply());
        // A LinetypeIndex of -1 on both lines shows that each object lost its own linetype when
        // the page was applied.
        Assert.All(ids, id => Assert.Equal(-1, s.Doc.Objects.FindId(id).Attributes.LinetypeIndex));
      }
    }

    [Fact]
    public void HatchImportAddsTheFilesNewPatternsAndCancelOnAClashImportsNothing()
    {
      using (var s = new CommandsTests.Session())
      {
        var file = Path.Combine(Path.GetTempPath(), "patterns-" + Guid.NewGuid().ToString("N") + ".pat");
        // A pattern file line holds the angle, origin x,y and offset x,y. Here that is angle 0 at
        // origin 0,0 with offset 0,0.5. Brick is new, so no clash dialog appears, the Cancel
        // answer is never used, and conflict stays null.
        File.WriteAllText(file, "*Brick, courses\n0, 0,0, 0,0.5\n");
        var page = DocumentPage(s.Doc, "Hatch");
        var vm = ViewModelOf(page.PageControl);
        string conflict = null;
        Drive(() => vm.GetType().GetMethod("ImportButtonCommand").Invoke(vm, null), file, "Cancel", text => conflict = text);
        Assert.Null(conflict);
        Assert.True(page.OnApply());
        // One definition line in the file gives one hatch line.
        Assert.Equal(1, s.Doc.HatchPatterns.FindName("Brick").HatchLineCount);

        // The same file again clashes with Brick: Cancel leaves the page's list as it was.
        var before = Names(vm, "HatchCollection");
        Drive(() => vm.GetType().GetMethod("ImportButtonCommand").Invoke(vm, null), file, "Cancel", text => conflict = text);
        Assert.Contains("Brick", conflict);
        // Cancel on the clash leaves the list exactly as it was, item for item.
        Assert.Equal(before, Names(vm, "HatchCollection"));
        File.Delete(file);
      }
    }

    [Fact]
    public void SectionStylesPageOpensOnTheDocumentsStyles()
    {
      using (var s = new CommandsTests.Session())
      {
        s.Doc.SectionStyles.Add(new SectionStyle { Name = "Cut A" });
        var page = DocumentPage(s.Doc, "Section Styles");
        var vm = ViewModelOf(page.PageControl);
        Assert.Contains("Cut A", Names(vm, "SectionStylesCollection"));

        // The host reads no model files: a picked file holds no section styles, which the page
        // tells and imports nothing.
        var file = Path.Combine(Path.GetTempPath(), "styles-" + Guid.NewGuid().ToString("N") + ".3dm");
        File.WriteAllBytes(file, new byte[16]);
        string message = null;
        // The open-file dialog gets the file. A Showing event with no widget is the message box,
        // and its text is kept.
        EventHandler<ShowingEventArgs> drive = (sender, e) =>
        {
          if (e.Widget is Eto.Forms.OpenFileDialog) { e.Handler.Set("FileName", file); e.Result = Eto.Forms.DialogResult.Ok; }
          else if (e.Widget == null) message = e.Text;
        };
        HeadlessPlatform.Showing += drive;
        try { vm.GetType().GetMethod("ImportButtonCommand").Invoke(vm, null); }
        finally { HeadlessPlatform.Showing -= drive; File.Delete(file); }
        Assert.Equal("The selected file does not contain any document section styles.", message);
        // Cut A is still the only style, so nothing was imported.
        Assert.Equal(new[] { "Cut A" }, Names(vm, "SectionStylesCollection"));
      }
    }

    [Fact]
    public void ScriptedLinetypePageListsTheDocumentsLinetypes()
    {
      using (var s = new CommandsTests.Session())
      {
        var rail = new Linetype { Name = "Rail" };
        rail.SetSegments(new[] { 2.0, -1.0 });
        s.Doc.Linetypes.Add(rail);
        var page = DocumentPage(s.Doc, "Linetypes");
        // The scripted run prints each linetype as its name followed by its pattern, for example
        // "Rail: 2, -1".
        Assert.Equal(Rhino.Commands.Result.Success, page.RunScript(s.Doc, Rhino.Commands.RunMode.Scripted));
        Assert.Contains("Rail: 2, -1", s.Text);
      }
    }

    [Fact]
    public void DataOfAnUnloadedPlugInNamesNoPackageUnlessTheIdIsOnTheSkipList()
    {
      using (var s = new CommandsTests.Session())
      {
        var unknown = Guid.NewGuid();
        // Document data for a plug-in id that is not loaded, with an empty byte array, logs that
        // id with a note that no package provides it.
        Rhino.PlugIns.PlugIn.LoadPlugInDocumentData(s.Doc, unknown, new byte[0], null);
        Assert.Contains("not loaded (" + unknown + "); no package provides it", s.Text);

        var skipped = Guid.NewGuid();
        // The list entry is upper case while Guid.ToString gives lower case, so the check below
        // passes only if the lookup matches across letter case.
        PlugIn.CommandSettings("PackageManager").SetStringList("UnknownUserDataBlockList", new[] { skipped.ToString().ToUpperInvariant() });
        Rhino.PlugIns.PlugIn.LoadPlugInDocumentData(s.Doc, skipped, new byte[0], null);
        Assert.DoesNotContain(skipped.ToString(), s.Text);
        // The block list is cleared so this setting does not carry over into other tests.
        PlugIn.CommandSettings("PackageManager").SetStringList("UnknownUserDataBlockList", new string[0]);
      }
    }
}
}
