/*
 * More command tests run through the shared CommandsTests.Session. Dialogs are answered by
 * headless Showing handlers that first check the widget's type or title, so other windows shown in
 * the same run pass untouched. Several commands read process-wide state: view-model static
 * defaults, image contrast and persistent application settings. Tests that set such state put it
 * back in a finally block, so the serial collection's later tests start clean. Most checks read
 * the command's printed result line or its report lines from the session's captured console text.
 */
using System;
using System.IO;
using System.Linq;
using Eto.Headless;
using Rhino.Geometry;
using Xunit;

namespace Tests
{
  /// <summary>Test commands of part 003 (Commands/TestCommands and the test commands at the root of src/), run from the host's command registry.</summary>
  [Collection("Host commands")]
  public class CommandsTestCommandsBTests
  {
    [Fact]
    public void UserInterfaceObjectsAddAGripAButtonAndASliderAndASecondRunRemovesThem()
    {
      using (var s = new CommandsTests.Session())
      {
        // The first run adds three objects to the document's view user interface: a rotation grip
        // at (1, 2, 3), a "Hello" button and a slider over 0 to 10 that shows "0".
        s.Run("TestUserInterfaceObjects");
        var ui = s.Doc.ViewUserInterface;
        Assert.Equal(3, ui.Count);
        var grip = Assert.Single(ui.Find<Rhino.UI.RotationGripUserInterfaceObject>());
        Assert.Equal(new Point3d(1, 2, 3), grip.GripLocation);
        Assert.Equal("Hello", Assert.Single(ui.Find<Rhino.UI.UserInterfaceButton>()).Text);
        var slider = Assert.Single(ui.Find<Rhino.UI.UserInterfaceSlider>());
        Assert.Equal(new Interval(0, 10), slider.Range);
        Assert.Equal("0", slider.ValueAsFormattedString());
        // A second run of the same command removes all three, leaving the collection empty.
        s.Run("TestUserInterfaceObjects");
        Assert.Equal(0, ui.Count);
      }
    }

    [Fact]
    public void PrintWidthDialogPrintsTheWidthsChosenInBothDialogs()
    {
      using (var s = new CommandsTests.Session())
      {
        // `chosen` holds the widths handed out in showing order, and `shown` counts the dialogs
        // answered.
        var chosen = new[] { 0.35, 0.5 };
        int shown = 0;
        EventHandler<ShowingEventArgs> choose = (sender, e) =>
        {
          if (e.Widget is Rhino.UI.Forms.PrintWidthDialog dialog)
          {
            // The post-increment picks 0.35 for the first dialog and 0.5 for the second.
            dialog.SelectedWidth = chosen[shown++];
            // Close(true) accepts the dialog with the width just set.
            dialog.Close(true);
          }
        };
        HeadlessPlatform.Showing += choose;
        try { s.Run("TestPrintWidthDialog"); }
        finally { HeadlessPlatform.Showing -= choose; }
        Assert.Equal(2, shown);
        // Lines are trimmed and compared with each number's ToString, so the current culture's
        // decimal separator matches the printed widths.
        var lines = s.Text.Split('\n').Select(l => l.Trim()).ToArray();
        Assert.Contains(0.35.ToString(), lines);
        Assert.Contains(0.5.ToString(), lines);
        Assert.Contains("Command TestPrintWidthDialog: Success", s.Text);
      }
    }

    [Fact]
    public void SectionStyleDialogCancelsWithoutDefaultsAndAddsTheAcceptedStyle()
    {
      using (var s = new CommandsTests.Session())
      {
        // With no defaults set and no handler, the run cancels, as its result line shows.
        s.Run("TestShowSectionStyleDialog");
        Assert.Contains("Command TestShowSectionStyleDialog: Cancel", s.Text);
        EventHandler<ShowingEventArgs> accept = (sender, e) =>
        {
          // Closing with Success accepts the dialog as it stands.
          if (e.Widget is Rhino.UI.DialogPanels.SectionStyleCommandDialog dialog) dialog.Close(Rhino.Commands.Result.Success);
        };
        // The dialog's static defaults are a style named "Cut" and an empty object list. Both are
        // reset to null in the finally block, so no later test sees them.
        Rhino.UI.ViewModels.ClippingPlaneObjectPropertiesViewModel.DefaultSectionStyle = new Rhino.DocObjects.SectionStyle { Name = "Cut" };
        Rhino.UI.ViewModels.ClippingPlaneObjectPropertiesViewModel.DefaultRhinoObjects = new Rhino.DocObjects.RhinoObject[0];
        HeadlessPlatform.Showing += accept;
        try { s.Run("TestShowSectionStyleDialog"); }
        finally
        {
          HeadlessPlatform.Showing -= accept;
          Rhino.UI.ViewModels.ClippingPlaneObjectPropertiesViewModel.DefaultSectionStyle = null;
          Rhino.UI.ViewModels.ClippingPlaneObjectPropertiesViewModel.DefaultRhinoObjects = null;
        }
        Assert.Contains("Command TestShowSectionStyleDialog: Success", s.Text);
        // The accepted style is added to the document's section styles under its name.
        Assert.Contains(s.Doc.SectionStyles, st => st.Name == "Cut");
      }
    }

    [Fact]
    public void GeometryErrorReportOffersTheWrittenModelFile()
    {
      using (var s = new CommandsTests.Session())
      {
        // `offered` keeps the reports the dialog was shown with. Close(false) then declines the
        // dialog.
        Rhino.UI.Forms.GeometryErrorReportDialog.Report[] offered = null;
        EventHandler<ShowingEventArgs> decline = (sender, e) =>
        {
          if (e.Widget is Rhino.UI.Forms.GeometryErrorReportDialog dialog) { offered = dialog.Reports; dialog.Close(false); }
        };
        HeadlessPlatform.Showing += decline;
        try { s.Run("TestGeometryErrorReport"); }
        finally { HeadlessPlatform.Showing -= decline; }
        Assert.Contains("Command TestGeometryErrorReport: Success", s.Text);
        // Exactly one report is offered, and its Source names the command's class.
        var report = Assert.Single(offered);
        Assert.Equal("TestGeometryErrorReportCommand", report.Source);
        try
        {
          // The sphere mesh, the box, the circle and three points.
          var file = Rhino.FileIO.File3dm.Read(report.Filename);
          // The written model file holds six objects, three of them points.
          Assert.Equal(6, file.Objects.Count);
          Assert.Equal(3, file.Objects.Count(o => o.Geometry is Point));
        }
        finally { File.Delete(report.Filename); }
        // Once declined, no report is left pending.
        Assert.Empty(Rhino.UI.Forms.GeometryErrorReportDialog.PendingReports);
      }
    }

    [Fact]
    public void DocumentTextShowsAndTogglesTheUserTextPanel()
    {
      using (var s = new CommandsTests.Session())
      {
        var id = Rhino.UI.ObjectProperties.UserStringsPanelControl.PanelId;
        // One document string gives the panel one grid row made of its key and value.
        s.Doc.Strings.SetString("client", "ACME");
        // Show opens the panel and Toggle closes it again.
        s.Run("-DocumentText Show");
        Assert.True(Rhino.UI.Panels.IsPanelVisible(id));
        var panel = Assert.IsType<Rhino.UI.ObjectProperties.UserStringsPanelControl>(Rhino.UI.Panels.GetPanel(id, s.Doc.RuntimeSerialNumber));
        var row = Assert.IsType<Eto.Forms.GridItem>(Assert.Single(panel.Grid.DataStore));
        Assert.Equal(new object[] { "client", "ACME" }, row.Values);
        s.Run("-DocumentText Toggle");
        Assert.False(Rhino.UI.Panels.IsPanelVisible(id));
      }
    }

    [Fact]
    public void ParallelMeshingGivesTheSameMeshesInEveryTaskAndAddsTheSolid()
    {
      using (var s = new CommandsTests.Session())
      {
        // The command is run with the Duplicate option and 3 tasks, then compares the meshes the
        // tasks made.
        s.Run("-TestParallelMeshing Duplicate 3");
        Assert.Contains("Command TestParallelMeshing: Success", s.Text);
        // No task differs, and the absent "Identical … 0" line means the identical count is not
        // zero. The single Brep is the solid that gets added.
        Assert.Contains("Different meshes among 3 tasks: 0", s.Text);
        Assert.DoesNotContain("Identical meshes among 3 tasks: 0", s.Text);
        Assert.IsType<Brep>(Assert.Single(s.Doc.Objects).Geometry);
      }
    }

    [Fact]
    public void BrepBooleanRoundTripPassesItsChecksWithTheOutcomeWireValues()
    {
      using (var s = new CommandsTests.Session())
      {
        // The expected lines keep the command's own two-space spacing after PASS.
        s.Run("TestBrepBooleanRoundTrip");
        Assert.Contains("PASS  Unchanged is 0", s.Text);
        Assert.Contains("PASS  Modified is 1", s.Text);
        // The regex accepts any check count, as long as the summary says all passed.
        Assert.Matches("TestBrepBooleanRoundTrip: all [0-9]+ checks passed", s.Text);
      }
    }

    [Fact]
    public void BlockDefinitionSettingsSurviveTheModelFileRoundTrip()
    {
      using (var s = new CommandsTests.Session())
      {
        // No check line may end in FAIL. The linked definition's source archive and relative path
        // are reported as shown.
        s.Run("TestBillInstanceDefinitionGeometry");
        Assert.DoesNotContain("-> FAIL", s.Text);
        Assert.Contains("linked SourceArchive points at source file -> PASS", s.Text);
        Assert.Contains("(info) linked RelativePath = 'source_block.3dm'", s.Text);
        Assert.Contains("Command TestBillInstanceDefinitionGeometry: Success", s.Text);
      }
    }

    [Fact]
    public void SquishUnrollsAHalfCylinderAndSquishBackPutsAMarkOnIt()
    {
      using (var s = new CommandsTests.Session())
      {
        // A half cylinder of radius 1 and height 2 as a mesh of eight quads round the arc.
        var mesh = new Mesh();
        // There are 9 angles from 0 to π in steps of π/8, with two vertices per angle. Vertex 2i
        // lies at z = 0 and vertex 2i + 1 at z = 2.
        for (int i = 0; i <= 8; i++)
        {
          double a = Math.PI * i / 8;
          mesh.Vertices.Add(Math.Cos(a), Math.Sin(a), 0);
          mesh.Vertices.Add(Math.Cos(a), Math.Sin(a), 2);
        }
        // Face i joins bottom 2i, the next bottom 2i + 2, the next top 2i + 3 and top 2i + 1,
        // giving eight quads around the arc.
        for (int i = 0; i < 8; i++)
          mesh.Faces.AddFace(2 * i, 2 * i + 2, 2 * i + 3, 2 * i + 1);
        var shape = s.Doc.Objects.AddMesh(mesh);
        // The mark lies on the surface at the arc's apex (angle π/2) at half height.
        var mark = s.Doc.Objects.AddPoint(new Point3d(0, 1, 1));
        // Typed picks are no preselection, so the run goes on without the closing options prompt.
        s.Run("TestSquishCS " + shape + " " + mark + " \"\"");
        // The run must succeed and report that the area is unchanged.
        Assert.Contains("Command TestSquishCS: Success", s.Text);
        Assert.Contains("Area: unchanged", s.Text);
        var flat = s.Doc.Objects.Select(o => o.Geometry).OfType<Mesh>().Last();
        // The last mesh and the last point in the document are the ones the squish added.
        Assert.All(flat.Vertices, v => Assert.Equal(0.0, v.Z, 9));
        // The unrolled strip is the arc's length (of the chords) by the height.
        var box = flat.GetBoundingBox(true);
        // Each of the 8 chords spans π/8, so its length is 2·sin(π/16). The total is 16·sin(π/16)
        // ≈ 3.121, which is longer than the height of 2, so it is the box's longer side.
        Assert.Equal(16 * Math.Sin(Math.PI / 16), Math.Max(box.Max.X - box.Min.X, box.Max.Y - box.Min.Y), 6);
        var carried = s.Doc.Objects.Select(o => o.Geometry).OfType<Point>().Last().Location;
        // The carried mark lies on the flat result at z = 0.
        Assert.Equal(0.0, carried.Z, 9);

        // The carried mark goes back onto the half cylinder where it came from.
        var flatId = s.Doc.Objects.Last(o => o.Geometry is Mesh).Id;
        // The unrolled mesh and its carried mark are the last mesh and point in the document, and
        // they are passed to the squish-back run.
        var flatMark = s.Doc.Objects.Last(o => o.Geometry is Point).Id;
        s.Run("TestSquishBackCS " + flatId + " " + flatMark + " \"\"");
        Assert.Contains("Command TestSquishBackCS: Success", s.Text);
        var back = s.Doc.Objects.Select(o => o.Geometry).OfType<Point>().Last().Location;
        // The mark comes back within 1e-6 of where it started, (0, 1, 1).
        Assert.Equal(0.0, back.DistanceTo(new Point3d(0, 1, 1)), 6);
      }
    }

    [Fact]
    public void SvgThemesStepperSetsTheIconAdjustmentAndRedrawsTheToolbarIcons()
    {
      using (var s = new CommandsTests.Session())
      {
        // A toolbar item with a minimal SVG is put on the left dock site. Its icon is kept so the
        // test can check it gets replaced.
        var item = new Rhino.UI.Internal.TabPanels.Controls.ToolBarControlItem { Svg = "<svg/>" };
        Rhino.UI.Internal.TabPanels.TabPanelDockSites.FromDocument(s.Doc).Left.Control.Items.Add(item);
        var before = item.Icon;
        // Contrast is static, so its old value is saved here and restored in the finally block.
        double contrast = Rhino.UI.ImageResources.contrast;
        EventHandler<ShowingEventArgs> raise = (sender, e) =>
        {
          // The first stepper is the contrast.
          if (e.Widget is Eto.Forms.Dialog dialog) dialog.Children.OfType<Eto.Forms.NumericStepper>().First().Value = 2.5;
        };
        HeadlessPlatform.Showing += raise;
        try { s.Run("TestSvgThemes"); }
        finally { HeadlessPlatform.Showing -= raise; }
        try
        {
          // The stepper's 2.5 reaches the static contrast.
          Assert.Equal(2.5, Rhino.UI.ImageResources.contrast);
          // The item's icon is a new object, so the toolbar icons were redrawn.
          Assert.NotSame(before, item.Icon);
        }
        finally { Rhino.UI.ImageResources.contrast = contrast; }
      }
    }

    [Fact]
    public void IconThemeDoneSavesTheStoredThemesBack()
    {
      using (var s = new CommandsTests.Session())
      {
        // Application settings outlive the session, so the finally block deletes both the theme
        // child and the current-theme item.
        var app = Rhino.PersistentSettings.RhinoAppSettings;
        // A stored theme "Blue" with two colours is made the current theme.
        app.AddChild("Rhino.Options.TabPanels.IconTheme").SetString("Blue", "Blue:{#ff0000,#00ff00}");
        app.SetString("Rhino.Options.TabPanels.CurrentTheme", "Blue");
        EventHandler<ShowingEventArgs> done = (sender, e) =>
        {
          // The handler acts only on the dialog titled "Icon Themes" and presses its Done button.
          if (e.Widget is Eto.Forms.Dialog<Rhino.Commands.Result> dialog && dialog.Title == "Icon Themes")
            dialog.Children.OfType<Eto.Forms.Button>().First(b => b.Text == "Done").PerformClick();
        };
        HeadlessPlatform.Showing += done;
        try
        {
          s.Run("TestIconTheme");
          Assert.Contains("Command TestIconTheme: Success", s.Text);
          Assert.True(app.TryGetChild("Rhino.Options.TabPanels.IconTheme", out var themes));
          Assert.Contains("Blue", themes.Keys);
          // The match ignores case, so however the colour's hex digits are written back, the check
          // still finds it.
          Assert.Contains("ff0000", themes.GetString("Blue"), StringComparison.OrdinalIgnoreCase);
          Assert.True(app.TryGetString("Rhino.Options.TabPanels.CurrentTheme", out _));
        }
        finally
        {
          HeadlessPlatform.Showing -= done;
          app.DeleteChild("Rhino.Options.TabPanels.IconTheme");
          app.DeleteItem("Rhino.Options.TabPanels.CurrentTheme");
        }
      }
    }

    [Fact]
    public void IconThemeDoneKeepsTheStoredPairsOfTheDefaultTheme()
    {
      using (var s = new CommandsTests.Session())
      {
        var app = Rhino.PersistentSettings.RhinoAppSettings;
        // Only a "Default" theme is stored, and no current theme is set.
        app.AddChild("Rhino.Options.TabPanels.IconTheme").SetString("Default", "Default:{#ff0000,#00ff00}");
        EventHandler<ShowingEventArgs> done = (sender, e) =>
        {
          if (e.Widget is Eto.Forms.Dialog<Rhino.Commands.Result> dialog && dialog.Title == "Icon Themes")
            dialog.Children.OfType<Eto.Forms.Button>().First(b => b.Text == "Done").PerformClick();
        };
        HeadlessPlatform.Showing += done;
        try
        {
          s.Run("TestIconTheme");
          Assert.True(app.TryGetChild("Rhino.Options.TabPanels.IconTheme", out var themes));
          // After Done, the stored "Default" entry still holds its colours.
          Assert.Contains("ff0000", themes.GetString("Default"), StringComparison.OrdinalIgnoreCase);
        }
        finally
        {
          // The current-theme item is deleted here as well, so anything the run stored doesn't
          // reach the next test.
          HeadlessPlatform.Showing -= done;
          app.DeleteChild("Rhino.Options.TabPanels.IconTheme");
          app.DeleteItem("Rhino.Options.TabPanels.CurrentTheme");
        }
      }
    }

    [Fact]
    public void XamlEtoAddsTheTypedPointOrThePointOfItsXamlDialog()
    {
      using (var s = new CommandsTests.Session())
      {
        // The scripted run takes the typed point and shows no dialog.
        s.Run("-TestXamlEto 1,2,3");
        var point = Assert.IsType<Rhino.DocObjects.PointObject>(Assert.Single(s.Doc.Objects));
        Assert.Equal(new Point3d(1, 2, 3), point.PointGeometry.Location);

        // Interactive: the dialog is read from its XAML view; its steppers are bound to the view
        // model's point and its OK button adds it.
        EventHandler<ShowingEventArgs> answer = (o, e) =>
        {
          var dialog = (Eto.Forms.Dialog<Rhino.Commands.Result>)e.Widget;
          var steppers = dialog.Children.OfType<Eto.Forms.NumericStepper>().ToArray();
          // Steppers 1 and 2 feed Y and Z. X stays 0, which gives the expected (0, 7, -1.5).
          steppers[1].Value = 7;
          steppers[2].Value = -1.5;
          dialog.DefaultButton.PerformClick();
        };
        HeadlessPlatform.Showing += answer;
        try { s.Run("TestXamlEto"); }
        finally { HeadlessPlatform.Showing -= answer; }
        Assert.Contains("Command TestXamlEto: Success", s.Text);
        Assert.Equal(new Point3d(0, 7, -1.5), s.Doc.Objects.OfType<Rhino.DocObjects.PointObject>().Last().PointGeometry.Location);
      }
    }
  }
}
