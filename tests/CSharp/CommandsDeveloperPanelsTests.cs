using System;
using System.Collections.Generic;
using System.Linq;
using Eto.Forms;
using Eto.Headless;
using Rhino.UI;
using Rhino.UI.Internal.TabPanels.IO.Structures;
using Xunit;

namespace Tests
{
  /// <summary>The developer commands of part 003 that float panel containers and show forms, run from the host's command
  /// registry on the headless platform.</summary>
  [Collection("Host commands")]
  public class CommandsDeveloperPanelsTests
  {
    /// <summary>Runs the line; each window shown meanwhile goes to the handler.</summary>
    static void RunShowing(CommandsTests.Session s, string line, Action<Window> onShown)
    {
      EventHandler<ShowingEventArgs> answer = (sender, e) => { if (e.Widget is Window w) onShown(w); };
      HeadlessPlatform.Showing += answer;
      try { s.Run(line); }
      finally { HeadlessPlatform.Showing -= answer; }
    }

    [Fact]
    public void NewPanelSystemFloatsAPanelContainerAndAMainGroupSidebarAndShowsThemAgain()
    {
      using (var s = new CommandsTests.Session())
      {
        // The layers panel is registered by its test command; the default toolbar file gets a main group (an empty file
        // made for the test leaves the cache afterwards).
        s.Run("-TestLayersPanel Hide");
        var cache = Rhino.UI.Internal.TabPanels.IO.RuiCache.GlobalInstance;
        var loaded = cache.TryGetRuiFile(Rhino.UI.Internal.RuiIo.RuiDefaultRui.Id, out _);
        var file = Rhino.UI.RuiIo.RuiDefaultRui.File;
        var group = new RuiToolBarGroup(Rhino.UI.RuiIo.RuiDefaultRui.MainToolBarGroupId) { Name = new LocalizedText("Main") };
        group.ToolBars.Add(new NewToolBar(Guid.NewGuid()) { Name = new LocalizedText("Standard") });
        file.Groups.Add(group);
        var shown = new List<Window>();
        try
        {
          RunShowing(s, "TestNewPanelSystem", shown.Add);
          Assert.Equal(new[] { "New Panel Collection", "Test Sidebar" }, shown.Select(w => w.Title));
          var panels = (TabControl)((Form)shown[0]).Content;
          var layers = Panels.GetCaption(PanelIds.Layers);
          Assert.Contains(layers, panels.Pages.Select(p => p.Text));
          Assert.Equal(layers, panels.SelectedPage.Text);
          var multiDoc = Assert.Single(panels.Pages, p => p.Text == "Multi Doc Panel");
          Assert.StartsWith("Document " + s.Doc.RuntimeSerialNumber + ":", ((Label)((Panel)multiDoc.Content).Content).Text);

          // The sidebar holds the main group's toolbars, 25 pixels right of and below the mouse.
          var sidebar = (Form)shown[1];
          Assert.Equal(new[] { "Standard" }, ((TabControl)sidebar.Content).Pages.Select(p => p.Text));
          Assert.Equal(new Eto.Drawing.Size(154, 280), sidebar.ClientSize);
          var mouse = Mouse.Position;
          Assert.Equal(new Eto.Drawing.Point((int)mouse.X + 25, (int)mouse.Y + 25), sidebar.Location);

          // A second run shows the two hidden windows again and makes no new ones.
          foreach (var window in shown)
            window.Visible = false;
          var again = new List<Window>();
          RunShowing(s, "TestNewPanelSystem", again.Add);
          Assert.Empty(again);
          Assert.All(shown, w => Assert.True(w.Visible));
        }
        finally
        {
          foreach (var window in shown)
            window.Close();
          file.Groups.Remove(group);
          if (!loaded)
            cache.TryRemoveRuiFile(file, false);
        }
      }
    }

    [Fact]
    public void GettingStartedScriptedShowsTheGuideMovesHomeAndReopensAtTheLastPage()
    {
      using (var s = new CommandsTests.Session())
      {
        Form form = null;
        RunShowing(s, "-TestGettingStarted On \"\"", w => form = (Form)w);
        Assert.Equal("Getting Started with Rhino", form.Title);
        var webView = form.Children.OfType<WebView>().Single();
        Assert.Equal(new Uri("https://guide.example/docs/guides/user-guide/"), webView.Url);

        // A new home is shown at once; Off closes the form, which remembers the page shown.
        s.Run("-TestGettingStarted Url https://example.test/start/ \"\"");
        Assert.Equal(new Uri("https://example.test/start/"), webView.Url);
        s.Run("-TestGettingStarted Off \"\"");
        Assert.True(form.IsDisposed);

        // The next open starts at the remembered page; Reset forgets it and Url Default brings the home page back.
        Uri start = null;
        RunShowing(s, "-TestGettingStarted On Off Reset Url Default \"\"", w => start = ((Form)w).Children.OfType<WebView>().Single().Url);
        Assert.Equal(new Uri("https://example.test/start/"), start);
        Assert.Contains("Getting Started: home page is now https://guide.example/docs/guides/user-guide/", s.Text);
      }
    }
  }
}
