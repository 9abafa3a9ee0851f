/*
 * Runs the toolbar, menu and icon-editor commands against toolbar files written on the fly and
 * linked into the global toolbar file cache. WriteRui produces a small file of fixed content under
 * a new id, or under the default file's id when LoadDefaultFile needs one; tests then look results
 * up in RuiCache.GlobalInstance or in the document's UIInstance. Dialogs are answered from
 * headless Showing handlers, and the global switches the commands touch are saved and restored in
 * finally blocks because the cache and settings outlive each test.
 */
using System;
using System.IO;
using System.Linq;
using Eto.Forms;
using Eto.Headless;
using Rhino.UI.Internal.TabPanels;
using Rhino.UI.Internal.TabPanels.IO;
using Rhino.UI.Internal.TabPanels.SvgEditor;
using Xunit;

namespace Tests
{
  /// <summary>The toolbar and RUI file commands of part 003 (TabPanels): they run from the host's registry on toolbar files
  /// read into the host's cache.</summary>
  [Collection("Host commands")]
  public class CommandsTabPanelsTests
  {
    /// <summary>Writes a toolbar file of a new id: macros _Line and _Circle, toolbars Main (Line, a separator, Circle linking
    /// to Curves) and Curves, a menu Curve, a visible group of Curves and a hidden one of Main.</summary>
    static string WriteRui(string folder, string alias, out Guid id, Guid? fileId = null)
    {
      // The folder from NewFolder is only a path, so it is created here.
      Directory.CreateDirectory(folder);
      // A given fileId lets the default file be written under its fixed id; otherwise each call
      // gets a new one, so files do not clash in the shared cache.
      id = fileId ?? Guid.NewGuid();
      Guid line = Guid.NewGuid(), circle = Guid.NewGuid(), main = Guid.NewGuid(), curves = Guid.NewGuid();
      var path = Path.Combine(folder, alias + ".rui");
      // In Main the third item runs the Circle macro and links to Curves; the menu item refers to
      // the Line macro by its id.
      File.WriteAllText(path,
        "<rui id=\"" + id + "\" alias=\"" + alias + "\"><name>" + alias + "</name>" +
        "<macros><macro id=\"" + line + "\"><script>_Line</script><tooltip>Line</tooltip><menu_text>Line</menu_text></macro>" +
        "<macro id=\"" + circle + "\"><script>_Circle</script><tooltip>Circle</tooltip></macro></macros>" +
        "<toolbars><toolbar id=\"" + main + "\"><name>Main</name><item id=\"" + Guid.NewGuid() + "\" left=\"" + line + "\"/>" +
        "<item id=\"" + Guid.NewGuid() + "\" separator=\"true\"/><item id=\"" + Guid.NewGuid() + "\" left=\"" + circle + "\" link=\"" + curves + "\"/></toolbar>" +
        "<toolbar id=\"" + curves + "\"><name>Curves</name></toolbar></toolbars>" +
        "<menus><menu id=\"" + Guid.NewGuid() + "\"><name>Curve</name><item macro=\"" + line + "\"/></menu></menus>" +
        "<groups><group id=\"" + Guid.NewGuid() + "\" visible=\"true\"><name>Curve tools</name><toolbar id=\"" + curves + "\"/></group>" +
        "<group id=\"" + Guid.NewGuid() + "\"><name>Hidden</name><toolbar id=\"" + main + "\"/></group></groups></rui>");
      return path;
    }

    static void LoadDefaultFile()
    {
      // Links a default file only when the cache lacks one under its id, so the first test that
      // calls it decides what later ones see.
      if (!RuiCache.GlobalInstance.TryGetRuiFile(Rhino.UI.Internal.RuiIo.RuiDefaultRui.Id, out _))
        Assert.NotNull(ToolBarFileController.LinkToFile(WriteRui(NewFolder(), "Default", out _, Rhino.UI.Internal.RuiIo.RuiDefaultRui.Id)));
    }

    static string NewFolder() { return Path.Combine(Path.GetTempPath(), "tabpanels-" + Guid.NewGuid().ToString("N")); }

    [Fact]
    public void ToolbarOpensAFileAndShowToolBarShowsItsToolbarForTheDocument()
    {
      using (var s = new CommandsTests.Session())
      {
        // Eight hex digits of a new GUID keep the alias apart from those of other tests sharing
        // the cache.
        var alias = "Open" + Guid.NewGuid().ToString("N").Substring(0, 8);
        var path = WriteRui(NewFolder(), alias, out var id);
        s.Run("-Toolbar Open " + path + " \"\"");
        Assert.True(RuiCache.GlobalInstance.TryGetRuiFile(id, out var file));
        Assert.Equal(new[] { "Main", "Curves" }, file.Toolbars.Select(t => t.Name.GetText()));

        // The toolbar is named by file alias and toolbar name joined by a dot.
        s.Run("-ShowToolBar " + alias + ".Curves");
        Assert.Contains("Toolbar '" + alias + ".Curves' shown in container 'Curves'", s.Text);
        // The shown toolbar is recorded on the UI instance of this document.
        Assert.True(UIInstance.TryGetNewOrExistingInstance(s.Doc.RuntimeSerialNumber, out var instance));
        Assert.Contains(instance.ShownToolBars, t => t.FileId == id && t.ToolBar.Name.GetText() == "Curves");

        s.Run("-ShowToolBar NoSuchToolbar");
        Assert.Contains("Toolbar 'NoSuchToolbar' not found.", s.Text);
      }
    }

    [Fact]
    public void ExportRuiFileRefusesOkWithoutAPickThenWritesThePickedFileAsRui()
    {
      using (var s = new CommandsTests.Session())
      {
        var folder = NewFolder();
        var alias = "Export" + Guid.NewGuid().ToString("N").Substring(0, 8);
        Assert.NotNull(ToolBarFileController.LinkToFile(WriteRui(folder, alias, out var id)));
        var target = Path.Combine(folder, "exported");
        string refused = null;
        EventHandler<ShowingEventArgs> answer = (sender, e) =>
        {
          // With no widget the event is taken as a message, whose text is the refusal.
          if (e.Widget == null)
            refused = e.Text;
          else if (e.Widget is Rhino.UI.Forms.CommandDialog dialog && dialog.Content?.DataContext is ToolBarFilesViewModel vm)
          {
            // The first OK comes with no file picked and draws the refusal; after the file is
            // picked the second OK goes on.
            dialog.OkButton.PerformClick();
            vm.SelectedFile = vm.Files.Single(f => f.File.File.Id == id);
            dialog.OkButton.PerformClick();
          }
          else if (e.Widget is SaveFileDialog save)
          {
            // The target has no extension; the file is expected at the same path with ".rui"
            // added.
            save.FileName = target;
            e.Result = DialogResult.Ok;
          }
        };
        var newToolbars = ToolbarSettings.UseNewToolbars;
        // The test runs with the new toolbars switched off and puts the value back afterwards.
        ToolbarSettings.UseNewToolbars = false;
        HeadlessPlatform.Showing += answer;
        try { s.Run("ExportRuiFile"); }
        finally
        {
          HeadlessPlatform.Showing -= answer;
          ToolbarSettings.UseNewToolbars = newToolbars;
        }
        Assert.Equal("You must select a file to export", refused);
        Assert.Contains("Command ExportRuiFile: Success", s.Text);
        Assert.True(AssembledSerialization.TryDeserialize(target + ".rui", out var written).IsSuccess);
        Assert.Equal(id, written.Id);
        var main = written.Toolbars.Single(t => t.Name.GetText() == "Main");
        // Items map to their left macro's script, so the separator, having no macro, shows as
        // null.
        Assert.Equal(new[] { "_Line", null, "_Circle" }, main.Items.Select(i => i.Left?.Script));
        // The third item's link must resolve to the Curves toolbar of the written file.
        Assert.True(main.Items[2].Link.TryGetToolbar(out var linked));
        Assert.Equal("Curves", linked.Name.GetText());
      }
    }

    [Fact]
    public void TestHotToolbarsReloadsAChangedFileIntoTheCache()
    {
      using (var s = new CommandsTests.Session())
      {
        var alias = "Hot" + Guid.NewGuid().ToString("N").Substring(0, 8);
        var path = WriteRui(NewFolder(), alias, out var id);
        Assert.NotNull(ToolBarFileController.LinkToFile(path));
        // The file on disk changes after linking, so the cache holds the old macros until the
        // command reloads it.
        File.WriteAllText(path, File.ReadAllText(path).Replace("_Circle", "_Arc"));
        try
        {
          s.Run("TestHotToolbars");
          Assert.Contains("Reloaded " + path + "!", s.Text);
          Assert.True(RuiCache.GlobalInstance.TryGetRuiFile(id, out var file));
          Assert.Equal(new[] { "_Line", "_Arc" }, file.Macros.Select(m => m.Script));
        }
        finally
        {
          // The command's watchers live on; later tests write toolbar files, whose change events
          // would reload them into the cache from the watcher's thread.
          var watchers = (System.Collections.Generic.List<FileSystemWatcher>)typeof(Commands.Commands.TabPanels.TestHotToolbarsCommand)
            .GetProperty("Watchers", System.Reflection.BindingFlags.NonPublic | System.Reflection.BindingFlags.Static).GetValue(null);
          // Disposing stops the watchers and clearing empties the static list, so a later run
          // starts without them.
          watchers.ForEach(w => w.Dispose());
          watchers.Clear();
        }
      }
    }
    [Fact]
    public void MenusAndTestGetRhinoMenuStructureShowTheMenusOfTheDefaultFile()
    {
      using (var s = new CommandsTests.Session())
      {
        LoadDefaultFile();
        object[] items = null;
        string dump = null;
        EventHandler<ShowingEventArgs> answer = (sender, e) =>
        {
          if (!(e.Widget is Rhino.UI.Forms.CommandDialog dialog)) return;
          // Menus shows the menu editor, where picking the first menu fills its item list;
          // TestGetRhinoMenuStructure shows a text area, whose text is kept.
          if (dialog.Content is Rhino.UI.Internal.TabPanels.MenuEditor.RhinoMenuEditorPanel editor)
          {
            editor.Menus.SelectedIndex = 0;
            items = ((System.Collections.IEnumerable)editor.Items.DataStore).Cast<object>().ToArray();
          }
          else if (dialog.Content is Panel panel && panel.Content is RichTextArea text)
            dump = text.Text;
        };
        HeadlessPlatform.Showing += answer;
        try
        {
          s.Run("Menus");
          s.Run("TestGetRhinoMenuStructure");
        }
        finally { HeadlessPlatform.Showing -= answer; }
        Assert.Equal(new[] { "Default.Line" }, items.Select(i => i.ToString()));
        // The dump indents each level by two more spaces: the file alias, its Curve menu, then the
        // Line item; empty pieces are dropped.
        Assert.Equal(new[] { "Default", "  Curve", "    Line" }, dump.Split(new[] { Environment.NewLine }, StringSplitOptions.RemoveEmptyEntries));
      }
    }

    [Fact]
    public void TestSvgEditClearsTheStableFlagAndOpensTheEditorWithTheFlags()
    {
      using (var s = new CommandsTests.Session())
      {
        var saved = SvgSwitcher.Debug;
        bool opened = false;
        // Records whether anything titled "Icon Editor" was shown at any time during the run.
        EventHandler<ShowingEventArgs> answer = (sender, e) => opened |= e.Text == "Icon Editor";
        HeadlessPlatform.Showing += answer;
        try
        {
          // Starting from the stable flag shows that the command clears it to None.
          SvgSwitcher.SetSvgEditor(SvgEditorFeatures.Stable);
          s.Run("TestSvgEdit EditorStyle=Experimental OpenEditor");
          Assert.True(opened);
          Assert.Equal(SvgEditorFeatures.None, SvgSwitcher.Debug);
          Assert.Equal(SvgModes.Edit, SvgSwitcher.LastOptions.Mode);
          Assert.Equal(SvgEditorFeatures.None, SvgSwitcher.LastOptions.EditorFeatures);
        }
        finally
        {
          HeadlessPlatform.Showing -= answer;
          // Restores the editor flag read at the start.
          SvgSwitcher.SetSvgEditor(saved);
        }
      }
    }
    [Fact]
    public void TestDefaultRuiAsNewPanelShowsTheToolbarsOfTheVisibleGroupsOnly()
    {
      using (var s = new CommandsTests.Session())
      {
        LoadDefaultFile();
        s.Run("TestDefaultRuiAsNewPanel");
        Assert.True(UIInstance.TryGetNewOrExistingInstance(s.Doc.RuntimeSerialNumber, out var instance));
        // Only the default file's toolbars are counted; Curves sits in the visible group, Main
        // only in the hidden one.
        var shown = instance.ShownToolBars.Where(t => t.FileId == Rhino.UI.Internal.RuiIo.RuiDefaultRui.Id).Select(t => t.ToolBar.Name.GetText());
        Assert.Equal(new[] { "Curves" }, shown);
      }
    }
  }
}
