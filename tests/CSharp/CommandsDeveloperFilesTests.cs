/*
 * Runs developer commands against files and checks what they report, either in the session's text
 * or in Trace output. RunPicking answers any headless open-file dialog with a chosen path while
 * one command line runs. This lets the earth-anchor test feed the command a model saved with a
 * known anchor, and then one written without any. The toolbar test writes a small .rui file, links
 * it, and captures Trace output through a temporary listener. Handlers, listeners, cache entries
 * and temp files are undone in finally blocks, so later tests in the shared collection start from
 * the same state.
 */
using System;
using System.IO;
using Eto.Headless;
using Rhino.DocObjects;
using Rhino.UI.Internal.TabPanels;
using Rhino.UI.Internal.TabPanels.IO;
using Xunit;

namespace Tests
{
  /// <summary>Developer commands of part 003 that read the host's files: a model file's earth anchor, a toolbar file's
  /// icon table, the host's file watchers.</summary>
  [Collection("Host commands")]
  public class CommandsDeveloperFilesTests
  {
    /// <summary>
    /// Subscribes to the headless Showing event only for the duration of s.Run. Any OpenFileDialog
    /// the command shows gets file as its FileName and an Ok result; other widgets are left alone.
    /// The finally removes the handler even if Run throws, so it can't answer dialogs of later
    /// tests.
    /// </summary>
    static void RunPicking(CommandsTests.Session s, string line, string file)
    {
      EventHandler<ShowingEventArgs> pick = (sender, e) =>
      {
        if (e.Widget is Eto.Forms.OpenFileDialog) { e.Handler.Set("FileName", file); e.Result = Eto.Forms.DialogResult.Ok; }
      };
      HeadlessPlatform.Showing += pick;
      try { s.Run(line); }
      finally { HeadlessPlatform.Showing -= pick; }
    }

    [Fact]
    public void EarthAnchorIsReadBackFromASavedModelAndAFileWithoutOneFails()
    {
      using (var s = new CommandsTests.Session())
      {
        // Unique names under the temp folder keep repeated runs from colliding; both files are
        // deleted in the finally.
        var saved = Path.Combine(Path.GetTempPath(), "anchor-" + Guid.NewGuid().ToString("N") + ".3dm");
        var bare = Path.Combine(Path.GetTempPath(), "bare-" + Guid.NewGuid().ToString("N") + ".3dm");
        try
        {
          // The anchor is set before WriteFile so that it is saved into the model; bare is written
          // from an empty File3dm and is the case that must fail.
          s.Doc.EarthAnchorPoint = new EarthAnchorPoint { EarthBasepointLatitude = 47.5, EarthBasepointLongitude = -122.25, EarthBasepointElevation = 12 };
          Assert.True(s.Doc.WriteFile(saved, new Rhino.FileIO.FileWriteOptions()));
          Assert.True(new Rhino.FileIO.File3dm().Write(bare, 0));

          RunPicking(s, "TestImportEarthAnchor", saved);
          RunPicking(s, "TestImportEarthAnchor2", saved);
          // Snapshot of the output after the two reading runs; the last check looks only at what
          // was added after it, so earlier text can't satisfy it.
          var text = s.Text;
          // Splitting on the latitude line and subtracting one counts its occurrences, one per
          // command: three pieces give 2.
          Assert.Equal(2, text.Split(new[] { "Latitude: 47.5" }, StringSplitOptions.None).Length - 1);
          Assert.Contains("Longitude: -122.25", text);
          Assert.Contains("Elevation: 12", text);
          Assert.Contains("TestImportEarthAnchor2: Success", text);

          RunPicking(s, "TestImportEarthAnchor2", bare);
          Assert.Contains("Read failed.", s.Text.Substring(text.Length));
        }
        finally { File.Delete(saved); File.Delete(bare); }
      }
    }

    [Fact]
    public void ToolbarDebuggingCountsIconsStoredUnderAnotherId()
    {
      using (var s = new CommandsTests.Session())
      {
        // Four toolbar items cover the cases: icon id equal to the item id, an icon under a
        // different id, an icon with no id, and an item with no icon.
        Guid same = Guid.NewGuid(), other = Guid.NewGuid(), none = Guid.NewGuid(), plain = Guid.NewGuid();
        // Three arbitrary bytes serve only as icon payload; their content is not checked.
        var icon = Convert.ToBase64String(new byte[] { 1, 2, 3 });
        var path = Path.Combine(Path.GetTempPath(), "icons-" + Guid.NewGuid().ToString("N") + ".rui");
        File.WriteAllText(path,
          "<rui id=\"" + Guid.NewGuid() + "\"><name>Icons</name><toolbars><toolbar id=\"" + Guid.NewGuid() + "\"><name>Main</name>" +
          "<item id=\"" + same + "\"><icon id=\"" + same + "\">" + icon + "</icon></item>" +
          "<item id=\"" + other + "\"><icon id=\"" + Guid.NewGuid() + "\">" + icon + "</icon></item>" +
          "<item id=\"" + none + "\"><icon>" + icon + "</icon></item>" +
          "<item id=\"" + plain + "\"/></toolbar></toolbars></rui>");
        // The linked file is removed from RuiCache.GlobalInstance again in the finally.
        var file = ToolBarFileController.LinkToFile(path);
        var debug = new StringWriter();
        // The command's report goes to Trace rather than the session text, so a listener writing
        // into a StringWriter captures it.
        var listener = new System.Diagnostics.TextWriterTraceListener(debug);
        System.Diagnostics.Trace.Listeners.Add(listener);
        try
        {
          Assert.NotNull(file);
          s.Run("TestToolbarDebugging");
          // Flushing before reading makes sure buffered trace output has reached the StringWriter.
          listener.Flush();
          // Two icons sit under a key other than their own id; one of the two has no id at all.
          Assert.Contains("mismatch count = 2; real guid diff = 1", debug.ToString());
          Assert.Contains("TestToolbarDebugging: Success", s.Text);
        }
        finally
        {
          // Removing the listener keeps later tests from writing into this StringWriter.
          System.Diagnostics.Trace.Listeners.Remove(listener);
          RuiCache.GlobalInstance.TryRemoveRuiFile(file, false);
          File.Delete(path);
        }
      }
    }

    [Fact]
    public void FileWatcherStatusDumpsTheHostsWatchers()
    {
      using (var s = new CommandsTests.Session())
      {
        // A fresh session has registered no watchers, so the dump is expected to report a count of
        // 0.
        s.Run("TestFileWatcherStatus");
        Assert.Contains("File watchers: 0", s.Text);
        Assert.Contains("TestFileWatcherStatus: Success", s.Text);
      }
    }
  }
}
