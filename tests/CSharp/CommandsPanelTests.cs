/*
 * Tests the analysis, web browser, notifications, user text and end analysis panels on the
 * headless Eto platform. Each test opens a CommandsTests.Session, runs commands by their
 * command-line text through s.Run, and checks either the result lines collected in s.Text or panel
 * visibility through Rhino.UI.Panels. The user strings control, the end analysis panel and its
 * view model are built directly in code and driven through their own methods. The "Host commands"
 * collection keeps these tests from running in parallel with the other classes in that collection,
 * which use the same host state such as panel visibility and application settings.
 */
using System;
using System.IO;
using System.Linq;
using Commands.UI.EndAnalysis;
using Rhino.Display;
using Rhino.Geometry;
using Xunit;

namespace Tests
{
  /// <summary>The analysis panels of part 003 on the headless Eto platform.</summary>
  [Collection("Host commands")]
  public class CommandsPanelTests
  {
    /// <summary>
    /// Six of these commands open a modal dialog and are expected to end as Cancel.
    /// DirectionAnalysisTest docks a panel for each document instead.
    /// </summary>
    [Fact]
    public void EachAnalysisTestCommandOpensItsPanelInADialog()
    {
      using (var s = new CommandsTests.Session())
      {
        // All six run one after another in the same session, so s.Text keeps growing and each
        // check looks for that command's own Cancel line.
        foreach (var name in new[] { "ShowEndsTest", "ShowEdgesTest", "CurvatureGraphTest", "CurvatureAnalysisTest", "EmapTest", "ThicknessTest" })
        {
          s.Run(name);
          // The dialog closes at once on the headless platform, with no button pressed.
          Assert.Contains("Command " + name + ": Cancel", s.Text);
        }
        // This checks the whole log once, so a failure message from any one of the six fails the
        // test even if that command also printed Cancel.
        Assert.DoesNotContain("failed", s.Text);

        // This one registers its panel and opens it as a dock panel of the document.
        s.Run("DirectionAnalysisTest");
        var id = Commands.UI.DirectionAnalysis.DirectionAnalysisPanel.PanelId;
        Assert.True(Rhino.UI.Panels.IsPanelVisible(id));
        // The lookup passes the document's runtime serial number, so it checks the panel instance
        // that belongs to this document and not just any panel with that id.
        Assert.IsType<Commands.UI.DirectionAnalysis.DirectionAnalysisPanel>(Rhino.UI.Panels.GetPanel(id, s.Doc.RuntimeSerialNumber));
      }
    }

    [Fact]
    public void WebBrowserNavigatesAndShowsOrHidesItsPanel()
    {
      using (var s = new CommandsTests.Session())
      {
        var id = Rhino.UI.DialogPanels.WebBrowserPanel.PanelId;
        // The quoted empty string at the end is an empty entry that ends the command's remaining
        // prompt.
        s.Run("-WebBrowser Navigate https://example.com/help \"\"");
        Assert.Equal("https://example.com/help", Rhino.UI.DialogPanels.WebBrowserViewModel.Instance.Address);
        Assert.True(Rhino.UI.Panels.IsPanelVisible(id));
        var panel = Assert.IsType<Rhino.UI.DialogPanels.WebBrowserPanel>(Rhino.UI.Panels.GetPanel(id));
        Assert.Equal("https://example.com/help", panel.Address);

        // Navigate has just shown the panel, so Toggle is expected to hide it.
        s.Run("-WebBrowser Visible=Toggle \"\"");
        Assert.False(Rhino.UI.Panels.IsPanelVisible(id));
        // An address made only of spaces ends the command as Nothing, and the log is checked for
        // that result.
        s.Run("-WebBrowser Navigate \"  \"");
        Assert.Contains("Command WebBrowser: Nothing", s.Text);

        s.Run("Tutorials");
        Assert.True(Rhino.UI.Panels.IsPanelVisible(Rhino.UI.DialogPanels.TutorialsPanel.Id));
      }
    }

    [Fact]
    public void NotificationsPanelOpensForAWarningAndTheCommandShowsOrHidesIt()
    {
      using (var s = new CommandsTests.Session())
      {
        // The command and its modal queue watcher answer notification changes on the thread that made
        // them, the host's main thread; this test's thread stands for it (another test's thread may have made them).
        foreach (var type in new[] { typeof(Commands.Commands.NotificationsCommand), typeof(Commands.UI.ModalQueueWatcher) })
          type.GetField("_mainThreadId", System.Reflection.BindingFlags.NonPublic | System.Reflection.BindingFlags.Static)
            .SetValue(null, System.Threading.Thread.CurrentThread.ManagedThreadId);
        var id = Commands.UI.NotificationsPanel.PanelId;
        // Hiding the panel first gives a known starting state, whatever earlier tests left behind.
        s.Run("Notifications Hide");
        Assert.False(Rhino.UI.Panels.IsPanelVisible(id));

        var center = Rhino.Runtime.Notifications.NotificationCenter.Notifications;
        // An Info notification leaves the panel hidden. Only the Warning added after it opens the
        // panel.
        var info = new Rhino.Runtime.Notifications.Notification { Title = "Saved", SeverityLevel = Rhino.Runtime.Notifications.Notification.Severity.Info };
        center.Add(info);
        Assert.False(Rhino.UI.Panels.IsPanelVisible(id));
        var warning = new Rhino.Runtime.Notifications.Notification { Title = "Low disk", SeverityLevel = Rhino.Runtime.Notifications.Notification.Severity.Warning };
        center.Add(warning);
        Assert.True(Rhino.UI.Panels.IsPanelVisible(id));
        // Both notifications are taken out of the shared center before the command checks run. The
        // panel is still shown from the warning at that point.
        center.Remove(info); center.Remove(warning);

        // With the panel shown, Toggle hides it. The dashed scripted form with no option then
        // shows it again.
        s.Run("Notifications Toggle");
        Assert.False(Rhino.UI.Panels.IsPanelVisible(id));
        s.Run("-Notifications");
        Assert.True(Rhino.UI.Panels.IsPanelVisible(id));
        Assert.IsType<Commands.UI.NotificationsPanel>(Rhino.UI.Panels.GetPanel(id));
      }
    }

    [Fact]
    public void AttributeUserTextPageShowsAndWritesTheSelectedObjectsUserText()
    {
      using (var s = new CommandsTests.Session())
      {
        // The two points get different Part values, so that key is shown as Varies. Maker holds a
        // formula on a and a plain value on b.
        var a = s.Doc.Objects.FindId(s.Doc.Objects.AddPoint(new Point3d(0, 0, 0)));
        var b = s.Doc.Objects.FindId(s.Doc.Objects.AddPoint(new Point3d(1, 0, 0)));
        a.Attributes.SetUserString("Part", "A-1");
        b.Attributes.SetUserString("Part", "B-2");
        a.Attributes.SetUserString("Maker", "%<ObjectName()>%");
        a.Attributes.Name = "bolt";
        b.Attributes.SetUserString("Maker", "Acme");
        a.CommitChanges(); b.CommitChanges();
        a.Select(true); b.Select(true);

        // The Attribute User Text page shows this control for the selected objects.
        var control = new Commands.UI.UserStringsPanelControl();
        // Event args built with the document supply the currently selected objects, which here are
        // both points.
        control.InitializeControls(new Rhino.UI.ObjectPropertiesPageEventArgs(null, s.Doc).Objects);
        Assert.Equal(Commands.UI.UserStringsPanelControl.Varies, control.Items.Single(i => i.Key == "Part").Value);

        // SetItem and RemoveItem change only the control's own list. Nothing reaches the objects
        // until OnApply returns true.
        control.SetItem("Material", "Steel");
        control.RemoveItem("Maker");
        Assert.True(control.OnApply());
        // The objects are looked up again by id so that the checks read the attributes committed
        // by the apply.
        a = s.Doc.Objects.FindId(a.Id); b = s.Doc.Objects.FindId(b.Id);
        // "(varies)" keeps each object's own value; the removed key goes, the added one comes.
        Assert.Equal("A-1", a.Attributes.GetUserString("Part"));
        Assert.Equal("B-2", b.Attributes.GetUserString("Part"));
        Assert.Equal("Steel", b.Attributes.GetUserString("Material"));
        Assert.Null(a.Attributes.GetUserString("Maker"));

        // One object: a text field shows its result and is kept as the formula.
        b.Select(false);
        // The first apply removed Maker, so it is set again before the control is rebuilt for a
        // alone.
        a.Attributes.SetUserString("Maker", "%<ObjectName()>%");
        a.CommitChanges();
        control.InitializeControls(new Rhino.UI.ObjectPropertiesPageEventArgs(null, s.Doc).Objects);
        Assert.Equal("bolt", control.Items.Single(i => i.Key == "Maker").Value);
        control.OnApply();
        Assert.Equal("%<ObjectName()>%", s.Doc.Objects.FindId(a.Id).Attributes.GetUserString("Maker"));
      }
    }

    [Fact]
    public void EndPanelAddButtonTurnsTheModeOnForThePickedObjects()
    {
      using (var s = new CommandsTests.Session())
      {
        var curve = s.Doc.Objects.AddLine(new Point3d(0, 0, 0), new Point3d(1, 0, 0));
        var other = s.Doc.Objects.AddLine(new Point3d(0, 1, 0), new Point3d(1, 1, 0));
        // The panel's ImageButtons are taken in child order. The first turns end analysis on for
        // the picked objects and the second turns it off.
        var panel = new EndAnalysisPanel(s.Doc);
        var buttons = panel.Children.OfType<Rhino.UI.Controls.ImageButton>().ToList();
        var mode = VisualAnalysisMode.Find(VisualAnalysisMode.RhinoEndAnalysisModeId);

        // The pick is read from console input: the curve's id, then blank lines that end the
        // selection. Only the curve is picked, so the other line must stay out of the mode.
        Console.SetIn(new StringReader(curve + "\n\n"));
        buttons[0].PerformClick();
        Assert.True(s.Doc.Objects.FindId(curve).InVisualAnalysisMode(mode));
        Assert.False(s.Doc.Objects.FindId(other).InVisualAnalysisMode(mode));

        // The same input is fed again because the second button asks for its own pick.
        Console.SetIn(new StringReader(curve + "\n\n"));
        buttons[1].PerformClick();
        Assert.False(s.Doc.Objects.FindId(curve).InVisualAnalysisMode(mode));
      }
    }

    [Fact]
    public void EndOptionsRightClickKeepsOnlyThatOptionThenAllOfThem()
    {
      using (var s = new CommandsTests.Session())
      {
        // All four options start on. The first right-click on one box leaves only that option on,
        // and a second right-click while it is the only one on turns all four back on.
        var vm = EndAnalysisViewModel.FromDoc(s.Doc);
        vm.OpenCurveStarts = vm.OpenCurveEnds = vm.ClosedCurveSeams = vm.PolycurveJoints = true;
        var box = new EndAnalysisCheckBox { ID = "OpenCurveEnds" };

        vm.DetermineRightClickCheckStates(box);
        Assert.Equal(new[] { false, true, false, false }, new[] { vm.OpenCurveStarts, vm.OpenCurveEnds, vm.ClosedCurveSeams, vm.PolycurveJoints });
        // The application setting follows the view model, so OpenStarts already reads false after
        // the first right-click.
        Assert.False(Rhino.ApplicationSettings.EndAnalysisSettings.OpenStarts);

        vm.DetermineRightClickCheckStates(box);
        Assert.Equal(new[] { true, true, true, true }, new[] { vm.OpenCurveStarts, vm.OpenCurveEnds, vm.ClosedCurveSeams, vm.PolycurveJoints });
      }
    }
  }
}
