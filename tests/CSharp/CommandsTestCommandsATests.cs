/*
 * Tests run commands through a CommandsTests.Session, which gives each test a fresh active
 * document. After each run they check the document's objects, panels, view user-interface objects
 * or the console text. Interactive runs are answered by handlers on the headless Eto platform's
 * static Showing event, which fires as a window or dialog is shown. Each handler is attached just
 * around its run and detached in a finally block, so later runs in the same serial collection
 * don't pick it up.
 */
using System;
using System.Linq;
using Eto.Forms;
using Rhino.DocObjects;
using Rhino.Geometry;
using Xunit;

namespace Tests
{
  /// <summary>Test commands of part 003 (Commands/TestCommands: the Eto example, clipping plane manager, selection filter, custom view form, curve inflation, linetype selection, draft mesh, curve continuity, crash window), run from the host's command registry.</summary>
  [Collection("Host commands")]
  public class CommandsTestCommandsATests
  {
    /// <summary>
    /// Returns the first Window shown while the line runs, or null if none is shown. The `shown ??
    /// e.Widget as Window` keeps the first Window it sees, so later windows can't replace it. A
    /// non-Window widget gives null through `as`, so the next Window shown is still caught.
    /// </summary>
    static Window RunShowing(CommandsTests.Session s, string line)
    {
      Window shown = null;
      EventHandler<Eto.Headless.ShowingEventArgs> showing = (o, e) => shown = shown ?? e.Widget as Window;
      Eto.Headless.HeadlessPlatform.Showing += showing;
      // Showing is static, so the handler must come off even when Run throws; otherwise it would
      // keep capturing windows in later tests.
      try { s.Run(line); }
      finally { Eto.Headless.HeadlessPlatform.Showing -= showing; }
      return shown;
    }

    [Fact]
    public void ExampleEtoAddsThePickedOrTypedPoint()
    {
      using (var s = new CommandsTests.Session())
      {
        // With the leading hyphen the command takes its point from the typed coordinates and shows
        // no dialog.
        s.Run("-TestExampleEto 1,2,3");
        Assert.Equal(new Point3d(1, 2, 3), Assert.IsType<PointObject>(Assert.Single(s.Doc.Objects)).PointGeometry.Location);

        // Interactive: the dialog's steppers write the point's coordinates into the view model; OK adds it.
        EventHandler<Eto.Headless.ShowingEventArgs> answer = (o, e) =>
        {
          var dialog = (Dialog<Rhino.Commands.Result>)e.Widget;
          // The steppers are taken in child order: index 0 feeds X and index 2 feeds Z. The
          // untouched Y stepper leaves Y at 0, which gives the expected (4, 0, -2.5).
          var steppers = dialog.Children.OfType<NumericStepper>().ToArray();
          steppers[0].Value = 4;
          steppers[2].Value = -2.5;
          // The default button accepts the dialog, so the command adds the view model's point.
          dialog.DefaultButton.PerformClick();
        };
        Eto.Headless.HeadlessPlatform.Showing += answer;
        try { s.Run("TestExampleEto"); }
        finally { Eto.Headless.HeadlessPlatform.Showing -= answer; }
        Assert.Equal(new Point3d(4, 0, -2.5), s.Doc.Objects.OfType<PointObject>().Last().PointGeometry.Location);

        // Cancel adds nothing.
        answer = (o, e) => ((Dialog<Rhino.Commands.Result>)e.Widget).AbortButton.PerformClick();
        Eto.Headless.HeadlessPlatform.Showing += answer;
        try { s.Run("TestExampleEto"); }
        finally { Eto.Headless.HeadlessPlatform.Showing -= answer; }
        // Two objects: the scripted point and the accepted dialog point. The cancelled run added
        // none.
        Assert.Equal(2, s.Doc.Objects.Count());
      }
    }

    [Fact]
    public void ClippingPlaneManagerShowsHidesAndTogglesItsPanel()
    {
      using (var s = new CommandsTests.Session())
      {
        // The plane is named so the panel's list can be checked by text. The empty id array
        // attaches it to no viewport.
        s.Doc.Objects.AddClippingPlane(Plane.WorldXY, 5, 5, new Guid[0], new ObjectAttributes { Name = "Cut A" });
        var id = global::Commands.UI.ClippingPlaneManagerPanel.PanelId;
        // Show, Toggle and Hide are options of the scripted command. Two toggles in a row bring
        // the panel back to visible.
        s.Run("-TestClippingPlaneManager Show");
        Assert.True(Rhino.UI.Panels.IsPanelVisible(id));
        var panel = (global::Commands.UI.ClippingPlaneManagerPanel)Rhino.UI.Panels.GetPanel(id, s.Doc.RuntimeSerialNumber);
        // The panel's content is a ListBox whose item texts are the document's clipping plane
        // names.
        Assert.Equal(new[] { "Cut A" }, ((ListBox)panel.Content).Items.Select(i => i.Text));
        s.Run("-TestClippingPlaneManager Toggle");
        Assert.False(Rhino.UI.Panels.IsPanelVisible(id));
        s.Run("-TestClippingPlaneManager Toggle");
        Assert.True(Rhino.UI.Panels.IsPanelVisible(id));
        s.Run("-TestClippingPlaneManager Hide");
        Assert.False(Rhino.UI.Panels.IsPanelVisible(id));
      }
    }

    [Fact]
    public void SelectionFilterUiTogglesItsPanelOnlyWhenInteractive()
    {
      using (var s = new CommandsTests.Session())
      {
        var id = Rhino.UI.DialogPanels.SelectionFilterUi.PanelId;
        // The scripted run leaves the panel hidden; only the plain run toggles it, first on and
        // then off again.
        s.Run("-TestSelectionFilterUi");
        Assert.False(Rhino.UI.Panels.IsPanelVisible(id));
        s.Run("TestSelectionFilterUi");
        Assert.True(Rhino.UI.Panels.IsPanelVisible(id));
        s.Run("TestSelectionFilterUi");
        Assert.False(Rhino.UI.Panels.IsPanelVisible(id));
      }
    }

    [Fact]
    public void CustomViewFormIsOnePerDocumentWithAViewOfTheDocument()
    {
      using (var s = new CommandsTests.Session())
      {
        // RunShowing returns the form the command shows, so its title and layout can be checked.
        var form = Assert.IsAssignableFrom<Form>(RunShowing(s, "TestCustomCRhinoView"));
        Assert.Equal("TestCustomCRhinoView", form.Title);
        // The form's content is a Splitter whose first panel holds the ViewControl, bound to this
        // session's document.
        var view = Assert.IsType<Rhino.UI.Controls.ViewControl>(((Splitter)form.Content).Panel1);
        Assert.Same(s.Doc, view.Document);
        // A second run brings back the open window.
        Assert.Null(RunShowing(s, "TestCustomCRhinoView"));
        // Its Shaded button sets the view's display mode.
        form.Children.OfType<Button>().Single(b => b.Text == "Shaded").PerformClick();
        // Clicking Shaded switches the viewport's display mode, read back through its English
        // name.
        Assert.Equal("Shaded", view.Viewport.DisplayMode.EnglishName);
        form.Close();
      }
    }

    [Fact]
    public void InflateCrvPuffsAClosedCurveToTheTypedHeight()
    {
      using (var s = new CommandsTests.Session())
      {
        var square = s.Doc.Objects.AddPolyline(new[] { new Point3d(0, 0, 0), new Point3d(10, 0, 0), new Point3d(10, 10, 0), new Point3d(0, 10, 0), new Point3d(0, 0, 0) });
        // The square's id selects it and the first "" ends the selection. Resolution=1 sets an
        // option and 4 is the height. The last "" answers the final prompt with Enter.
        s.Run("-InflateCrv " + square + " \"\" Resolution=1 4 \"\"");
        Assert.Contains("InflateCrv: Success", s.Text);
        var mesh = Assert.IsType<Mesh>(s.Doc.Objects.Select(o => o.Geometry).OfType<Mesh>().Single());
        var zs = Enumerable.Range(0, mesh.Vertices.Count).Select(i => mesh.Vertices.Point3dAt(i).Z).ToArray();
        // The outline stays on the curve's plane; the inside rises, the highest point to the typed height.
        Assert.Equal(4.0, zs.Max(), 6);
        // The lowest vertex stays on the curve's plane at z = 0; the tolerances are 6 and 9
        // decimal places.
        Assert.Equal(0.0, zs.Min(), 9);
        // GetNakedEdgePointStatus is true for vertices on the mesh boundary. Those must stay at z
        // = 0, and at least one inner vertex must rise above it.
        var status = mesh.GetNakedEdgePointStatus();
        Assert.All(Enumerable.Range(0, zs.Length).Where(i => status[i]), i => Assert.Equal(0.0, zs[i], 9));
        Assert.Contains(Enumerable.Range(0, zs.Length), i => !status[i] && zs[i] > 0);
      }
    }

    [Fact]
    public void SelLinetypeSelectsNothingForAnUnknownName()
    {
      using (var s = new CommandsTests.Session())
      {
        // Add returns the new linetype's index. The line takes its linetype from itself, so
        // selection by that linetype finds it.
        int dashed = s.Doc.Linetypes.Add("Dashed", new[] { 1.0, -0.5 });
        var line = s.Doc.Objects.AddLine(new Line(new Point3d(0, 0, 0), new Point3d(1, 0, 0)), new ObjectAttributes { LinetypeSource = ObjectLinetypeSource.LinetypeFromObject, LinetypeIndex = dashed });
        // The lowercase "dashed" still selects the line, so the name lookup ignores case.
        s.Run("TestSelLinetype dashed");
        Assert.True(s.Doc.Objects.FindId(line).IsSelected(false) > 0);
        // Clearing the selection means the next check sees only what the second run selects.
        s.Doc.Objects.UnselectAll();
        // A misspelled name must not reuse the linetype of the earlier run.
        s.Run("TestSelLinetype Dashd");
        // IsSelected returns 0 for an unselected object. A name with no match must leave the line
        // unselected.
        Assert.Equal(0, s.Doc.Objects.FindId(line).IsSelected(false));
      }
    }

    [Fact]
    public void DraftMeshFollowsTheSlopeOfATiltedTriangle()
    {
      using (var s = new CommandsTests.Session())
      {
        // Adds a view with a Top projection to the document before the command runs.
        s.Doc.Views.Add("Top", Rhino.Display.DefinedViewportProjection.Top, new System.Drawing.Rectangle(0, 0, 800, 600), false);
        // The triangle rises along Y only: its height is z = y.
        var ramp = new Mesh();
        ramp.Vertices.Add(0, 0, 0);
        ramp.Vertices.Add(10, 0, 0);
        ramp.Vertices.Add(0, 10, 10);
        ramp.Faces.AddFace(0, 1, 2);
        var id = s.Doc.Objects.AddMesh(ramp);
        // The options come first, then the mesh id, and "" ends the selection.
        s.Run("TestDraftMesh DraftAngle=0 Samples=50 Solid=No " + id + " \"\"");
        Assert.Contains("Command TestDraftMesh: Success", s.Text);
        var draft = s.Doc.Objects.OfType<MeshObject>().Single(o => o.Id != id).MeshGeometry;
        var top = Enumerable.Range(0, draft.Vertices.Count).Select(i => draft.Vertices.Point3dAt(i)).OrderByDescending(p => p.Z).First();
        // The triangle's high corner is (0, 10, 10). The draft mesh's highest vertex must lie near
        // it, with Z > 8, Y > 8 and X < 2. The point's text is the failure message.
        Assert.True(top.Z > 8 && top.Y > 8 && top.X < 2, top.ToString());
      }
    }

    [Fact]
    public void CurveContinuityMarksJointsAndGaps()
    {
      using (var s = new CommandsTests.Session())
      {
        // A straight joint at (1,0), a corner at (2,0), and a gap of 0.5 to the next line.
        var poly = s.Doc.Objects.AddPolyline(new[] { new Point3d(0, 0, 0), new Point3d(1, 0, 0), new Point3d(2, 0, 0), new Point3d(2, 1, 0) });
        // This line starts 0.5 above the polyline's end (2, 1), so the gap's midpoint is (2,
        // 1.25).
        var line = s.Doc.Objects.AddLine(new Point3d(2, 1.5, 0), new Point3d(2, 3, 0));
        var form = Assert.IsAssignableFrom<Form>(RunShowing(s, "TestCurveContinuity " + poly + " " + line + " \"\""));
        // Three dots: one for each of the two polyline joints and one for the gap.
        var dots = s.Doc.ViewUserInterface.Find<Rhino.UI.TextDotUserInterfaceObject>();
        Assert.Equal(3, dots.Length);
        // The two collinear segments meet as G2, and the right-angle corner reads G0. The gap is
        // marked X at its midpoint, ((2, 1) + (2, 1.5)) / 2 = (2, 1.25).
        Assert.Equal("G2", dots.Single(d => d.DotLocation == new Point3d(1, 0, 0)).Text);
        Assert.Equal("G0", dots.Single(d => d.DotLocation == new Point3d(2, 0, 0)).Text);
        Assert.Equal("X", dots.Single(d => d.DotLocation == new Point3d(2, 1.25, 0)).Text);
        form.Close();
      }
    }

    [Fact]
    public void DotNetCrashWindowCatchesTheHandledException()
    {
      using (var s = new CommandsTests.Session())
      {
        // The form's StackLayout holds 15 items, one row per crash case.
        var form = Assert.IsAssignableFrom<Form>(RunShowing(s, "TestDotNetCrash"));
        Assert.Equal(15, ((StackLayout)form.Content).Items.Count);
        // The handled case catches its NullReferenceException and writes it to the console instead
        // of throwing.
        form.Children.OfType<Button>().Single(b => b.Text == "Throw then catch NRE (no crash)").PerformClick();
        Assert.Contains("Caught NRE: System.NullReferenceException", s.Text);
        // The overflow case's exception is not caught inside the command, so it comes out of
        // PerformClick.
        Assert.Throws<OverflowException>(() => form.Children.OfType<Button>().Single(b => b.Text == "Crash with Arithmetic Overflow").PerformClick());
        form.Close();
      }
    }
  }
}
