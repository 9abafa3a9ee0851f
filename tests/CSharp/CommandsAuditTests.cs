/*
 * These tests run host commands in a `CommandsTests.Session` and check the printed text, the
 * window shown, or the document the command changes. `SaveModel` writes a two-object model to a
 * temporary .3dm file. The audit tests read that file back in three ways: through the text-only
 * command, with the path fed on the console; through the windowed command, whose window is caught
 * by `HeadlessPlatform.Showing`; or by calling `FileAuditor` directly. The layout tests export one
 * page view to a temporary file, make a fresh document the active one, and import into it either
 * by command or through the Layouts panel's Import button. Every test that writes a temporary file
 * deletes it in a finally block, and `Showing` handlers are removed there too, so they can't
 * answer dialogs in later tests of the collection.
 */
using System;
using System.IO;
using System.Linq;
using Eto.Forms;
using Eto.Headless;
using Rhino.DocObjects;
using Rhino.FileIO;
using Rhino.Geometry;
using Xunit;
using Audit = Commands.Commands.Audit3dmFile;

namespace Tests
{
  /// <summary>Part 003's file audit (a saved model file read chunk by chunk) and layouts, run from the host's registry.</summary>
  [Collection("Host commands")]
  public class CommandsAuditTests
  {
    /// <summary>A document of a line on a second layer and a circle, saved as a model file.</summary>
    static string SaveModel(CommandsTests.Session s, out Guid line, out Guid circle)
    {
      // `Layers.Add` returns the new layer's index, and the line takes it through its attributes.
      // The window test expects that index to be 1, after "Default".
      int parts = s.Doc.Layers.Add("Parts", System.Drawing.Color.Red);
      line = s.Doc.Objects.AddLine(new Point3d(0, 0, 0), new Point3d(10, 0, 0), new ObjectAttributes { LayerIndex = parts });
      // The circle gets no attributes, so it stays on the document's current layer.
      circle = s.Doc.Objects.AddCircle(new Circle(Point3d.Origin, 5));
      // A fresh GUID in the name keeps runs from sharing a file; the caller owns the path and must
      // delete it.
      var path = Path.Combine(Path.GetTempPath(), "audit-" + Guid.NewGuid().ToString("N") + ".3dm");
      // If this write fails, the test stops here instead of auditing a missing or partial file.
      Assert.True(s.Doc.WriteFile(path, new FileWriteOptions()));
      return path;
    }

    [Fact]
    public void ScriptedAuditPrintsEachTableAndObjectRecordOfTheSavedFile()
    {
      using (var s = new CommandsTests.Session())
      {
        var path = SaveModel(s, out var line, out var circle);
        try
        {
          // The scripted audit runs the host's text-only audit, which asks for the file on the next line.
          s.Registry.LoadAssembly(typeof(Host.Audit3dmFileOldCommand).Assembly, TextWriter.Null);
          // The trailing newline ends the line the command reads as the file name. Without it the
          // read would not complete at a line break.
          Console.SetIn(new StringReader(path + "\n"));
          s.Run("-Audit3dmFile");
          var text = s.Text;
          Assert.Contains("TCODE_PROPERTIES_TABLE: length = ", text);
          Assert.Contains("TCODE_LAYER_TABLE: length = ", text);
          Assert.Contains("Layer name = Parts", text);
          // Counting lines, not just checking that the text is there, pins exactly one object
          // record each for the line and the circle.
          Assert.Equal(2, text.Split('\n').Count(l => l.Contains("TCODE_OBJECT_RECORD: length = ")));
          Assert.Contains("Rhino object uuid: " + line, text);
          Assert.Contains("(ON_LineCurve)", text);
          Assert.Contains("Table tally: 5 chunks", text);
          Assert.Contains("Command Audit3dmFileOld: Success", text);
        }
        finally { File.Delete(path); }
      }
    }

    [Fact]
    public void AuditWindowListsTheTablesAndObjectsOfTheFileReadBack()
    {
      using (var s = new CommandsTests.Session())
      {
        var path = SaveModel(s, out var line, out var circle);
        Audit.MainInterface window = null;
        // The progress dialog closes itself when the audit has read the file; then the window shows.
        EventHandler<ShowingEventArgs> answer = (sender, e) => { if (e.Widget is Audit.MainInterface main) window = main; };
        // The handler only records the audit window; every other widget shown, such as the
        // progress dialog, is left to run as usual.
        HeadlessPlatform.Showing += answer;
        // The path is quoted so a temporary directory with spaces still reaches the command as one
        // argument.
        try { s.Run("Audit3dmFile \"" + path + "\""); }
        finally { HeadlessPlatform.Showing -= answer; File.Delete(path); }
        Assert.Contains("Command Audit3dmFile: Success", s.Text);
        Assert.NotNull(window);
        Assert.EndsWith(Path.GetFileName(path), window.Title);
        var entries = window.ViewModel.AuditEntries;
        // `Single` both asserts that there is exactly one layer-table entry and fetches it. Its
        // children are the file's layers in table order.
        var layers = entries.Single(e => e.TCODE == File3dmTypeCodes.TCODE_LAYER_TABLE);
        Assert.Equal(new[] { "Default", "Parts" }, layers.Children.Select(c => c.Name));
        var objects = entries.Single(e => e.TCODE == File3dmTypeCodes.TCODE_OBJECT_TABLE);
        // Object records come back in the order `SaveModel` added them: the line first, then the
        // circle.
        Assert.Equal(new[] { line, circle }, objects.Children.Select(c => c.Id));
        // Index 1 is the "Parts" layer that `SaveModel` put the line on.
        Assert.Equal(1, objects.Children[0].LayerIndex);
        // Both a line and a circle read back as curves.
        Assert.All(objects.Children, c => Assert.Equal(ObjectType.Curve, c.ObjectType));
      }
    }

    [Fact]
    public void AuditOfAFileThatIsNoModelFileReturnsThatItWontOpen()
    {
      var path = Path.Combine(Path.GetTempPath(), "audit-" + Guid.NewGuid().ToString("N") + ".3dm");
      File.WriteAllText(path, "not a model file");
      // Called directly, with no session or window. The auditor returns 1 for a file whose text is
      // not a model it can open.
      try { Assert.Equal(1, new Audit.FileAuditor().Audit3dmFile(path, string.Empty, null, System.Threading.CancellationToken.None)); }
      finally { File.Delete(path); }
    }

    [Fact]
    public void ExportedLayoutImportsIntoAnotherDocument()
    {
      using (var s = new CommandsTests.Session())
      {
        // Two pages are made so the export can be checked to carry only the named one.
        s.Doc.Views.AddPageView("Plan", 420, 297);
        s.Doc.Views.AddPageView("Elevation", 297, 210);
        s.Doc.Objects.AddLine(new Point3d(0, 0, 0), new Point3d(10, 0, 0));
        var path = Path.Combine(Path.GetTempPath(), "layout-" + Guid.NewGuid().ToString("N") + ".3dm");
        try
        {
          s.Run("-ExportLayout Plan \"" + path + "\"");
          Assert.Contains("Command ExportLayout: Success", s.Text);
          var file = File3dm.Read(path);
          Assert.Equal(new[] { "Plan" }, file.AllPageViews.Select(v => v.Name));
          // The single object matches the one line in the source document.
          Assert.Equal(1, file.Objects.Count());

          var target = new Rhino.RhinoDoc();
          // Making the new document the active one sends the import there instead of into `s.Doc`,
          // so the page count below starts from zero.
          Rhino.RhinoDoc.ActiveDoc = target;
          // The file holds one layout, so layout number 1 picks "Plan".
          s.Run("-ImportLayout \"" + path + "\" 1");
          Assert.Contains("Command ImportLayout: Success", s.Text);
          var page = target.Views.GetPageViews().Single();
          Assert.Equal("Plan", page.PageName);
          // The page's 420 x 297 size survives the export and import unchanged.
          Assert.Equal(420, page.PageWidth);
          Assert.Equal(297, page.PageHeight);
          // A layout number past the file's layouts imports nothing.
          s.Run("-ImportLayout \"" + path + "\" 2");
          // Still exactly one page: number 2 is past the file's single layout.
          Assert.Single(target.Views.GetPageViews());
        }
        finally { File.Delete(path); }
      }
    }

    [Fact]
    public void LayoutsPanelImportButtonRunsTheHostMacroThatImportsTheFilesLayouts()
    {
      using (var s = new CommandsTests.Session())
      {
        s.Doc.Views.AddPageView("Plan", 420, 297);
        var path = Path.Combine(Path.GetTempPath(), "layout-" + Guid.NewGuid().ToString("N") + ".3dm");
        EventHandler<Eto.Headless.ShowingEventArgs> answer = (o, e) =>
        {
          // Only the open-file dialog is answered, with the exported path and OK; any other widget
          // shown is left alone.
          if (e.Widget is OpenFileDialog) { e.Handler.Set("FileName", path); e.Result = DialogResult.Ok; }
        };
        Eto.Headless.HeadlessPlatform.Showing += answer;
        try
        {
          s.Run("-ExportLayout Plan \"" + path + "\"");
          var target = new Rhino.RhinoDoc();
          Rhino.RhinoDoc.ActiveDoc = target;
          // The panel is looked up by the target document's serial number, so its Import button
          // acts on that document.
          var panel = (Container)Rhino.UI.Panels.GetPanel(global::Commands.Commands.Layouts.LayoutsPanel.PanelId, target.RuntimeSerialNumber);
          // The button is found by its tooltip text, which must match exactly.
          var import = panel.Children.OfType<Rhino.UI.Controls.ImageToolTipButton>().Single(b => b.ToolTip == "Import...");
          // The button runs "! _NoEcho _ImportLayout", whose dialog asks for the file.
          typeof(Control).GetMethod("OnMouseUp", System.Reflection.BindingFlags.Instance | System.Reflection.BindingFlags.NonPublic)
            .Invoke(import, new object[] { new MouseEventArgs(MouseButtons.Primary, Keys.None, Eto.Drawing.PointF.Empty) });

          // Success shows that the macro reached the command and that the dialog answer above
          // supplied the file.
          Assert.Contains("Command ImportLayout: Success", s.Text);
          Assert.Equal("Plan", target.Views.GetPageViews().Single().PageName);
        }
        finally
        {
          // The handler is removed before the file is deleted, so no later dialog in the
          // collection gets this path.
          Eto.Headless.HeadlessPlatform.Showing -= answer;
          File.Delete(path);
        }
      }
    }

    [Fact]
    public void LayoutsPanelListsTheLayoutsAndItsViewModelAddsAGroup()
    {
      using (var s = new CommandsTests.Session())
      {
        var plan = s.Doc.Views.AddPageView("Plan", 420, 297);
        s.Doc.Views.AddPageView("Elevation", 297, 210);
        // The panel instance belongs to the session document through its runtime serial number.
        var panel = (global::Commands.Commands.Layouts.LayoutsPanel)Rhino.UI.Panels.GetPanel(global::Commands.Commands.Layouts.LayoutsPanel.PanelId, s.Doc.RuntimeSerialNumber);
        Assert.NotNull(panel);
        var grid = panel.Children.OfType<TreeGridView>().Single();
        // Rows are read through reflection, only by their `Name` property.
        string NameOf(object item) => (string)item.GetType().GetProperty("Name").GetValue(item);
        // One row for all layouts, holding the document's pages in page order.
        var all = (TreeGridItem)grid.DataStore[0];
        Assert.Equal(new[] { "Plan", "Elevation" }, all.Children.Select(NameOf));

        // A new group takes the selected layout.
        var vm = panel.GetType().GetProperty("ViewModel", System.Reflection.BindingFlags.Instance | System.Reflection.BindingFlags.NonPublic).GetValue(panel);
        // Selecting the "Plan" row first is what makes the new group take that layout as its
        // member.
        vm.GetType().GetMethod("SetSelectedItems").Invoke(vm, new object[] { new object[] { all.Children[0] } });
        vm.GetType().GetMethod("CreateNewPageViewGroup").Invoke(vm, new object[] { null });
        // `Single` asserts that exactly one group was created.
        var group = s.Doc.PageViewGroups.Single();
        Assert.Equal("Group", group.Name);
        Assert.Equal(new[] { plan }, group.GetMembers());
        // The group's name appears among the grid's top-level rows, so the panel's data store was
        // refreshed after the view model added it.
        Assert.Contains("Group", Enumerable.Range(0, grid.DataStore.Count).Select(i => NameOf(grid.DataStore[i])));
      }
    }
  }
}
