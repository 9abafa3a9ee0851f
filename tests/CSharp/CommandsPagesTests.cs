/*
 * Exercises the panels, property pages and options pages that the commands plug-in registers, each
 * inside a host session on the headless Eto platform. Panels are opened through Rhino.UI.Panels
 * and closed in finally blocks, and any global application setting a test changes is put back
 * there too. Dialogs shown during a command are answered by Showing handlers that fill in controls
 * and click buttons. The last test starts the host twice in separate AppDomains sharing a
 * temporary config folder, so it can check that Alerter's options persist between starts.
 */
using System;
using System.Collections;
using System.Linq;
using Rhino.Geometry;
using Rhino.UI;
using Xunit;

namespace Tests
{
  /// <summary>Part 003: the panels and pages the commands plug-in registers that no command test opens, on the headless platform.</summary>
  [Collection("Host commands")]
  public class CommandsPagesTests
  {
    static Commands.CommandsPlugIn PlugIn => Commands.CommandsPlugIn.Instance;

    /// <summary>
    /// Reads a public instance property by name through reflection, for view models whose types the
    /// tests do not reference.
    /// </summary>
    static object Get(object model, string name) { return model.GetType().GetProperty(name).GetValue(model); }

    [Fact]
    public void RegisteredAnalysisAndTransformPanelsOpenForTheDocument()
    {
      using (var s = new CommandsTests.Session())
      {
        foreach (var type in new[] { typeof(Commands.UI.EdgeContinuity.EdgeContinuityPanel), typeof(Commands.UI.ZebraAnalysis.ZebraAnalysisPanel),
                                     typeof(Commands.UI.DraftAngleAnalysis.DraftAngleAnalysisPanel), typeof(Commands.UI.SoftTransformPanel) })
        {
          // The panel type's GUID serves as its panel id.
          var id = type.GUID;
          Assert.True(Panels.IsPanelRegistered(id), type.Name);
          Panels.OpenPanel(id);
          try
          {
            Assert.True(Panels.IsPanelVisible(id), type.Name);
            // The panel instance is fetched for this session's document by its runtime serial
            // number.
            var panel = Panels.GetPanel(id, s.Doc.RuntimeSerialNumber);
            Assert.IsType(type, panel);
            Assert.NotNull(((Eto.Forms.Panel)panel).Content);
          }
          finally
          {
            Panels.ClosePanel(id);
          }
        }

        // The zebra panel also opens in a dialog of its test command; the dialog closes at once here.
        s.Run("ZebraTest");
        // The dialog closes at once on the headless platform, so the command ends with Cancel.
        Assert.Contains("Command ZebraTest: Cancel", s.Text);
      }
    }

    [Fact]
    public void EdgeAnalysisPanelPicksTheEdgesToShowAndZoomsToThem()
    {
      using (var s = new CommandsTests.Session())
      {
        var id = Commands.UI.EdgeAnalysis.EdgeAnalysisPanel.PanelId;
        Panels.OpenPanel(id);
        try
        {
          // The panel is shown (and so loaded) in its dock bar: picking a radio button chooses the edges.
          var panel = (Eto.Forms.Panel)Panels.GetPanel(id, s.Doc.RuntimeSerialNumber);
          var zoom = panel.Children.OfType<Eto.Forms.Button>().Single(b => b.Text == "Zoom");
          Assert.False(zoom.Enabled);
          panel.Children.OfType<Eto.Forms.RadioButton>().Single(b => b.Text == "Naked edges").Checked = true;
          // Naked edges store 1 in ShowEdges; all edges store 0.
          Assert.Equal(1, Rhino.ApplicationSettings.EdgeAnalysisSettings.ShowEdges);
          Assert.True(zoom.Enabled);
          // Zoom runs a scripted command, which shows up in the session text.
          zoom.PerformClick();
          Assert.Contains("'_ZoomNaked", s.Text);
          // Going back to the first choice unchecks the other and shows all edges again.
          var all = panel.Children.OfType<Eto.Forms.RadioButton>().Single(b => b.Text == "All edges");
          all.Checked = true;
          Assert.Equal(0, Rhino.ApplicationSettings.EdgeAnalysisSettings.ShowEdges);
          Assert.False(panel.Children.OfType<Eto.Forms.RadioButton>().Single(b => b.Text == "Naked edges").Checked);
          Assert.False(zoom.Enabled);
        }
        finally
        {
          Panels.ClosePanel(id);
          // ShowEdges is put back to all edges so later tests start from it.
          Rhino.ApplicationSettings.EdgeAnalysisSettings.ShowEdges = 0;
        }
      }
    }

    [Fact]
    public void EmapPanelBrowsesToAnImageThatJoinsTheThumbnailsAndDeletesIt()
    {
      using (var s = new CommandsTests.Session())
      {
        var id = Commands.UI.EmapAnalysis.EmapAnalysisPanel.PanelId;
        // The current file names are saved so the finally block can restore both the list and the
        // selected file.
        var files = Rhino.ApplicationSettings.EmapAnalysisSettings.GetFileNames();
        var file = System.IO.Path.Combine(System.IO.Path.GetTempPath(), "emap-" + Guid.NewGuid().ToString("N") + ".png");
        // A real 4 by 4 PNG is written so the panel has an image to load as a thumbnail.
        new System.Drawing.Bitmap(4, 4).Save(file, System.Drawing.Imaging.ImageFormat.Png);
        EventHandler<Eto.Headless.ShowingEventArgs> pick = (sender, e) =>
        {
          // The handler answers the open file dialog with the temp file and OK, since the headless
          // platform shows nothing.
          if (e.Widget is Eto.Forms.OpenFileDialog) { e.Handler.Set("Filenames", new[] { file }); e.Result = Eto.Forms.DialogResult.Ok; }
        };
        Panels.OpenPanel(id);
        Eto.Headless.HeadlessPlatform.Showing += pick;
        try
        {
          var panel = (Eto.Forms.Panel)Panels.GetPanel(id, s.Doc.RuntimeSerialNumber);
          // Only controls whose exact type is Drawable are counted as thumbnails, not subclasses
          // of it.
          Func<int> thumbnails = () => panel.Children.Count(c => c.GetType() == typeof(Eto.Forms.Drawable));
          int before = thumbnails();
          Func<string, Rhino.UI.Controls.ImageButton> button = tip => panel.Children.OfType<Rhino.UI.Controls.ImageButton>().Single(b => b.ToolTip == tip);
          button("Browse").PerformClick();
          Assert.Equal(file, Rhino.ApplicationSettings.EmapAnalysisSettings.FileName);
          Assert.Contains(file, Rhino.ApplicationSettings.EmapAnalysisSettings.GetFileNames());
          Assert.Equal(before + 1, thumbnails());

          button("Delete").PerformClick();
          Assert.DoesNotContain(file, Rhino.ApplicationSettings.EmapAnalysisSettings.GetFileNames());
          Assert.Equal(before, thumbnails());
        }
        finally
        {
          Eto.Headless.HeadlessPlatform.Showing -= pick;
          Panels.ClosePanel(id);
          // The selected file goes back to the first saved name before the full list is restored.
          Rhino.ApplicationSettings.EmapAnalysisSettings.FileName = files[0];
          Rhino.ApplicationSettings.EmapAnalysisSettings.SetFileNames(files);
          System.IO.File.Delete(file);
        }
      }
    }

    [Fact]
    public void SoftTransformPanelSetsTheShapeAndDistanceAndRestoresTheDefaults()
    {
      using (var s = new CommandsTests.Session())
      {
        var id = typeof(Commands.UI.SoftTransformPanel).GUID;
        Panels.OpenPanel(id);
        try
        {
          var panel = (Eto.Forms.Panel)Panels.GetPanel(id, s.Doc.RuntimeSerialNumber);
          // Choosing "Along object" sets MeasureDistanceAlong, which is asserted below.
          panel.Children.OfType<Eto.Forms.RadioButton>().Single(b => b.Text == "Along object").Checked = true;
          // A click on the fourth segment (Sharp) selects it, as the platform does.
          var shape = panel.Children.OfType<Eto.Forms.SegmentedButton>().Single();
          Assert.Equal("Sharp", shape.Items[3].ToolTip);
          // Setting SelectedIndex stands in for the click and stores Shape 3.
          shape.SelectedIndex = 3;
          Assert.True(Rhino.ApplicationSettings.SoftTransformSettings.MeasureDistanceAlong);
          Assert.Equal(3, Rhino.ApplicationSettings.SoftTransformSettings.Shape);

          // Restore Defaults resets the stored shape and the segmented button's selection to 0.
          panel.Children.OfType<Rhino.UI.Controls.ImageButton>().Single(b => b.ToolTip == "Restore Defaults").PerformClick();
          Assert.Equal(0, Rhino.ApplicationSettings.SoftTransformSettings.Shape);
          Assert.Equal(0, shape.SelectedIndex);
        }
        finally
        {
          Panels.ClosePanel(id);
          // RestoreDefaults also resets MeasureDistanceAlong and anything else the test changed.
          Rhino.ApplicationSettings.SoftTransformSettings.RestoreDefaults();
        }
      }
    }

    [Fact]
    public void TestPropertiesPagesShowOnlyWhenTurnedOnAndCountTheSelectedObjects()
    {
      using (var s = new CommandsTests.Session())
      {
        var page = PlugIn.GetObjectPropertiesPages().Single(p => p.EnglishPageTitle == "TestObjectPropertiesPage");
        var args = new ObjectPropertiesPageEventArgs(null, s.Doc);
        Assert.False(page.ShouldDisplay(args));
        // The command turns the test pages on; running it again in the finally block turns them
        // off, which the last assertion checks.
        s.Run("TestShowTestPropertiesPanels");
        try
        {
          Assert.True(page.ShouldDisplay(args));
          var control = (Eto.Forms.Control)page.PageControl;
          s.Doc.Objects.FindId(s.Doc.Objects.AddPoint(new Point3d(0, 0, 0))).Select(true);
          // After one point is selected, UpdatePage refreshes the page's label with the selected
          // object count.
          page.UpdatePage(new ObjectPropertiesPageEventArgs(null, s.Doc));
          Assert.Equal("ObjectCount = 1", ((Eto.Forms.Label)Get(control, "Label")).Text);
        }
        finally
        {
          s.Run("TestShowTestPropertiesPanels");
        }
        Assert.False(page.ShouldDisplay(args));
      }
    }

    [Fact]
    public void LocationPageWritesTheEditedPlaceToTheDocumentsSunOnApply()
    {
      using (var s = new CommandsTests.Session())
      {
        var page = PlugIn.GetDocumentPropertiesDialogPages(s.Doc).Single(p => p.GetType().Name == "EarthLocationOptionsDialogPage");
        var panel = page.PageControl;
        // OnActivate runs first so the page's view model is loaded before it is edited.
        Assert.True(page.OnActivate(true));
        var model = Get(panel, "ElViewModel");
        model.GetType().GetProperty("Latitude").SetValue(model, 47.5);
        model.GetType().GetProperty("Longitude").SetValue(model, 8.25);
        // Not written before Apply.
        Assert.NotEqual(47.5, s.Doc.RenderSettings.Sun.Latitude);
        // OnApply copies the model's latitude and longitude to the document's sun.
        Assert.True(page.OnApply());
        Assert.Equal(47.5, s.Doc.RenderSettings.Sun.Latitude);
        Assert.Equal(8.25, s.Doc.RenderSettings.Sun.Longitude);
      }
    }

    [Fact]
    public void DocumentUserTextAndAdvancedPagesEditTheirValues()
    {
      using (var s = new CommandsTests.Session())
      {
        var userText = PlugIn.GetDocumentPropertiesDialogPages(s.Doc).Single(p => p.EnglishPageTitle == "Document User Text");
        var control = Assert.IsType<Commands.UI.UserStringsPanelControl>(userText.PageControl);
        // The item is written to the document strings only when OnApply runs.
        control.SetItem("Project", "Bridge");
        Assert.True(userText.OnApply());
        Assert.Equal("Bridge", s.Doc.Strings.GetValue("Project"));

        // A temporary settings section appears on the Advanced page under the key "section.name",
        // here AdvancedPageProbe.Count.
        var section = Rhino.PersistentSettings.RhinoAppSettings.AddChild("AdvancedPageProbe");
        section.SetInteger("Count", 3);
        try
        {
          var advanced = PlugIn.GetOptionsDialogPages().Single(p => p.EnglishPageTitle == "Advanced");
          var model = ((Eto.Forms.Control)advanced.PageControl).DataContext;
          Assert.True(advanced.OnActivate(true));
          var setting = ((IEnumerable)Get(model, "Settings")).Cast<object>().Single(v => (string)Get(v, "Key") == "AdvancedPageProbe.Count");
          // The string "7" set on the row's Value is written straight back to the section as the
          // integer 7, without OnApply.
          setting.GetType().GetProperty("Value").SetValue(setting, "7");
          Assert.Equal(7, section.GetInteger("Count"));
        }
        finally
        {
          Rhino.PersistentSettings.RhinoAppSettings.DeleteChild("AdvancedPageProbe");
        }
      }
    }

    [Fact]
    public void OptionsShowsTheRegisteredPagesAndOptionsPageOpensOneByItsName()
    {
      using (var s = new CommandsTests.Session())
      {
        string[] titles = null;
        string licenses = null;
        EventHandler<Eto.Headless.ShowingEventArgs> cancel = (sender, e) =>
        {
          // Only the dialog titled Options is handled: its tab titles and the labels on the
          // Licenses tab are recorded, then Cancel is clicked.
          if (!(e.Widget is Eto.Forms.Dialog<bool> dialog) || dialog.Title != "Options") return;
          var tabs = dialog.Children.OfType<Eto.Forms.TabControl>().Single();
          titles = tabs.Pages.Select(p => p.Text).ToArray();
          licenses = string.Join("|", tabs.Pages.Single(p => p.Text == "Licenses").Children.OfType<Eto.Forms.Label>().Select(l => l.Text));
          dialog.Children.OfType<Eto.Forms.Button>().Single(b => b.Text == "Cancel").PerformClick();
        };
        Eto.Headless.HeadlessPlatform.Showing += cancel;
        try { s.Run("Options"); }
        finally { Eto.Headless.HeadlessPlatform.Showing -= cancel; }
        Assert.Contains("Command Options: Cancel", s.Text);
        Assert.Contains("Advanced", titles);
        Assert.Contains("Alerter", titles);
        Assert.Contains("There are no licenses to display", licenses);

        // Alerter opens its page alone, by the page's English name: OK applies what was set on it.
        var alerter = Commands.Commands.Alerter.AlerterCommand.Instance;
        // Alerting starts off, and the finally block turns it off again for later tests.
        Assert.False(alerter.Enabled);
        EventHandler<Eto.Headless.ShowingEventArgs> enable = (sender, e) =>
        {
          if (!(e.Widget is Eto.Forms.Dialog<bool> dialog)) return;
          dialog.Children.OfType<Eto.Forms.CheckBox>().Single(c => c.Text == "Enable command alerting").Checked = true;
          dialog.Children.OfType<Eto.Forms.Button>().Single(b => b.Text == "OK").PerformClick();
        };
        Eto.Headless.HeadlessPlatform.Showing += enable;
        try
        {
          s.Run("Alerter");
          Assert.Contains("Command OptionsPage: Success", s.Text);
          Assert.True(alerter.Enabled);
        }
        finally { Eto.Headless.HeadlessPlatform.Showing -= enable; alerter.Enabled = false; }

        // The scripted form runs the page's script; an unknown name fails.
        s.Run("-Alerter");
        // The dashed form runs OptionsPage and then Alerter, and both succeed. Carriage returns
        // are removed so the check holds for either line ending.
        Assert.EndsWith("Command OptionsPage: Success\nCommand Alerter: Success", s.Text.TrimEnd().Replace("\r", ""));
        s.Run("-OptionsPage Nowhere");
        Assert.Contains("Unknown options page: Nowhere", s.Text);
        // An unknown page name ends the command with Failure.
        Assert.EndsWith("Command OptionsPage: Failure", s.Text.TrimEnd());
      }
    }

    /// <summary>One start of the host in a domain of its own (its own plug-ins, commands and their settings): it loads
    /// the plug-ins beside it, runs Alerter, and exits. The Options page shown is read, and in the first start set to
    /// alerting after 3 minutes and accepted; the second cancels it.</summary>
    public sealed class AlerterHostStart : MarshalByRefObject
    {
      /// <summary>
      /// Starts the host in this domain and returns the dialog's initial state as "Checked Value",
      /// for example "False 0".
      /// </summary>
      public string Run(bool set)
      {
        // Console output in this domain is sent to a StringWriter that nothing reads.
        Console.SetOut(new System.IO.StringWriter());
        Eto.Headless.HeadlessPlatform.Start();
        var registry = new Host.CommandRegistry();
        // Plug-ins are loaded from the host assembly's folder, and then commands from the host
        // assembly itself.
        registry.LoadFolder(System.IO.Path.GetDirectoryName(typeof(Host.CommandRegistry).Assembly.Location), System.IO.TextWriter.Null);
        registry.LoadAssembly(typeof(Host.CommandRegistry).Assembly, System.IO.TextWriter.Null);
        string shown = null;
        Eto.Headless.HeadlessPlatform.Showing += (sender, e) =>
        {
          if (!(e.Widget is Eto.Forms.Dialog<bool> dialog)) return;
          var enable = dialog.Children.OfType<Eto.Forms.CheckBox>().Single(c => c.Text == "Enable command alerting");
          var minutes = dialog.Children.OfType<Eto.Forms.NumericStepper>().Single();
          shown = enable.Checked + " " + minutes.Value;
          // With set true, alerting is turned on at 3 minutes and accepted with OK; otherwise the
          // dialog is cancelled.
          if (set) { enable.Checked = true; minutes.Value = 3; }
          dialog.Children.OfType<Eto.Forms.Button>().Single(b => b.Text == (set ? "OK" : "Cancel")).PerformClick();
        };
        registry.RunLine("Alerter");
        registry.RunLine("Exit");
        // The start ends through the Exit command and then Host.Program.Exit before returning what
        // the dialog showed.
        Host.Program.Exit();
        return shown;
      }
    }

    [Fact]
    public void AlerterOptionsLastWhenTheHostExitsAndStartsAgain()
    {
      // A new config folder for each test run means the first start sees the default settings.
      var data = System.IO.Directory.CreateDirectory(System.IO.Path.Combine(System.IO.Path.GetTempPath(), "host_data_" + Guid.NewGuid().ToString("N"))).FullName;
      var saved = Environment.GetEnvironmentVariable("XDG_CONFIG_HOME");
      // The variable is set before any domain is created, so both host starts read and write
      // settings in the temp folder.
      Environment.SetEnvironmentVariable("XDG_CONFIG_HOME", data);
      try
      {
        string Start(bool set)
        {
          // (the domain is not unloaded: the windowing libraries do not outlive an unload under Mono)
          var domain = AppDomain.CreateDomain("host", null, AppDomain.CurrentDomain.SetupInformation);
          // AlerterHostStart derives from MarshalByRefObject, so Run executes in the new domain
          // and only the string crosses back.
          return ((AlerterHostStart)domain.CreateInstanceAndUnwrap(typeof(AlerterHostStart).Assembly.FullName, typeof(AlerterHostStart).FullName)).Run(set);
        }
        // The first start sees the defaults and saves alerting at 3 minutes; the second start, in
        // a new domain, reads those values back and cancels.
        Assert.Equal("False 0", Start(true));
        Assert.Equal("True 3", Start(false));
      }
      finally
      {
        // The config variable is restored and the temporary folder deleted even if an assertion
        // fails.
        Environment.SetEnvironmentVariable("XDG_CONFIG_HOME", saved);
        System.IO.Directory.Delete(data, true);
      }
    }
  }
}
