/*
 * These tests run display-related developer commands in a session and check what the command
 * prints, plus the state it leaves: the view's realtime flags, panel visibility, static Eto flags,
 * a written profile, or objects added to the document. Windows a command opens are caught through
 * `HeadlessPlatform.Showing`, which keeps the first `Form` shown. The handler is unsubscribed in a
 * finally block, and the window is closed after its checks. Headless views draw nothing, so the
 * radius test rebuilds the command's conduit type by reflection and reads its labels.
 */
using System;
using System.IO;
using System.Linq;
using Eto.Forms;
using Rhino.Display;
using Rhino.DocObjects;
using Rhino.Geometry;
using Xunit;

namespace Tests
{
  /// <summary>Developer commands of part 003 on the display pipeline, realtime views, hidden lines and ribbon offsets, run from the host's command registry.</summary>
  [Collection("Host commands")]
  public class CommandsDeveloperDisplayTests
  {
    [Fact]
    public void RealtimeViewportTogglesSwitchTheActiveViewsRenderer()
    {
      using (var s = new CommandsTests.Session())
      {
        var view = s.Doc.Views.ActiveView;
        s.Run("TogglePausedActiveRealtimeViewport Suspend");
        // The view's starting display mode is not a realtime one, so the command only reports that
        // and changes nothing.
        Assert.Contains("Active view isn't in a realtime display mode", s.Text);

        // Switching to the raytraced mode gives the view a `RealtimeDisplayMode` whose flags the
        // toggles can change.
        view.ActiveViewport.DisplayMode = DisplayModeDescription.GetDisplayMode(DisplayModeDescription.RaytracedId);
        s.Run("TogglePausedActiveRealtimeViewport Suspend");
        // `s.Text` is passed as the failure message, so a failed assertion shows what the command
        // printed.
        Assert.True(view.RealtimeDisplayMode.Paused, s.Text);
        s.Run("TogglePausedActiveRealtimeViewport Resume");
        Assert.False(view.RealtimeDisplayMode.Paused);
        // Enter toggles.
        s.Run("ToggleLockedActiveRealtimeViewport \"\"");
        Assert.True(view.RealtimeDisplayMode.Locked, s.Text);
        Assert.Contains("Command ToggleLockedActiveRealtimeViewport: Success", s.Text);
      }
    }

    [Fact]
    public void DisplayPipelineTestCommandsToggleTheirConduitsAndWriteTheProfile()
    {
      using (var s = new CommandsTests.Session())
      {
        s.Run("TestDisplay2dPath");
        // Each run toggles the conduit, so two runs print "on." and then "off".
        s.Run("TestDisplay2dPath");
        Assert.Contains("TestDisplay2dPath: on.", s.Text);
        Assert.Contains("TestDisplay2dPath: off", s.Text);

        s.Run("TestEtoDisplayPipeline RasterizedInMagenta=On \"\"");
        // The option maps straight onto the static `EtoExtensions.ShowRasterizedDrawingInMagenta`
        // flag; the Off run below turns it back.
        Assert.True(Rhino.UI.EtoExtensions.ShowRasterizedDrawingInMagenta);
        Assert.Contains("Eto display pipeline test conduit enabled.", s.Text);
        Assert.Contains("Rasterized drawing: drawn, in magenta.", s.Text);
        s.Run("TestEtoDisplayPipeline RasterizedInMagenta=Off \"\"");
        Assert.Contains("Eto display pipeline test conduit disabled.", s.Text);

        // `Reset` clears anything recorded earlier, so the report starts empty before profiling is
        // turned on.
        s.Run("TestEtoDisplayPipelineProfile Reset Profiling=On \"\"");
        Assert.Contains("Nothing recorded yet.", s.Text);
        // A conduit drawing through Eto makes its graphics on the pipeline.
        s.Doc.Views.ActiveView.DisplayPipeline.CreateEtoGraphics().Dispose();
        s.Run("-TestEtoDisplayPipelineProfile Profiling=Off \"\"");
        // `Single` requires exactly one line with this prefix. `Trim` drops a trailing carriage
        // return so the rest of the line is a usable path.
        var line = s.Text.Split('\n').Single(l => l.StartsWith("Eto display pipeline profile written to ")).Trim();
        var path = line.Substring("Eto display pipeline profile written to ".Length);
        // Exactly one `CreateEtoGraphics` call is recorded, the one made just above while
        // profiling was on.
        try { Assert.Contains("\"CreateEtoGraphics\": 1", File.ReadAllText(path)); }
        finally { File.Delete(path); Rhino.UI.EtoDisplayPipelineProfiler.Reset(); }

        Form shown = null;
        // The `??` keeps the first `Form` shown and ignores any later ones.
        EventHandler<Eto.Headless.ShowingEventArgs> showing = (o, e) => shown = shown ?? e.Widget as Form;
        Eto.Headless.HeadlessPlatform.Showing += showing;
        try { s.Run("TestDisplayPipelineDrawable"); }
        finally { Eto.Headless.HeadlessPlatform.Showing -= showing; }
        Assert.Equal("DisplayPipelineDrawable vs Drawable", shown.Title);
        Assert.Single(shown.Children.OfType<Rhino.UI.Controls.DisplayPipelineDrawable>());
        shown.Close();
      }
    }

    [Fact]
    public void DisplayPropertiesOpensAndClosesTheHostPanel()
    {
      using (var s = new CommandsTests.Session())
      {
        var id = Rhino.UI.DialogPanels.DisplayPropertiesPanel.PanelId;
        // `Visible=Yes` opens the host's display properties panel.
        s.Run("-DisplayProperties Visible=Yes");
        Assert.True(Rhino.UI.Panels.IsPanelVisible(id));
        // Enter keeps the panel as it is.
        s.Run("-DisplayProperties \"\"");
        Assert.True(Rhino.UI.Panels.IsPanelVisible(id));
        // `Visible=No` closes it, and the Enter run after it leaves it closed.
        s.Run("-DisplayProperties Visible=No");
        Assert.False(Rhino.UI.Panels.IsPanelVisible(id));
        s.Run("-DisplayProperties \"\"");
        Assert.False(Rhino.UI.Panels.IsPanelVisible(id));
      }
    }

    [Fact]
    public void PreviewRenderedFormAddsAMaterialAndShowsItsPreview()
    {
      using (var s = new CommandsTests.Session())
      {
        Form shown = null;
        EventHandler<Eto.Headless.ShowingEventArgs> showing = (o, e) => shown = shown ?? e.Widget as Form;
        Eto.Headless.HeadlessPlatform.Showing += showing;
        try { s.Run("TestPreviewRendered"); }
        finally { Eto.Headless.HeadlessPlatform.Showing -= showing; }
        // Clicking the button adds a render material to the session document, and the form's image
        // view then gets a preview image.
        shown.Children.OfType<Button>().Single(b => b.Text == "Create a content").PerformClick();
        Assert.Single(s.Doc.RenderMaterials);
        Assert.NotNull(shown.Children.OfType<ImageView>().Single().Image);
        shown.Close();
      }
    }

    [Fact]
    public void ShowRadiusLabelsTheFaceOfASphereWithItsRadius()
    {
      using (var s = new CommandsTests.Session())
      {
        var sphere = new Sphere(new Point3d(10, 0, 0), 5);
        var id = s.Doc.Objects.AddBrep(sphere.ToRevSurface().ToBrep());
        // The id picks the sphere's brep, and the two empty strings answer the following prompts
        // with Enter.
        s.Run("TestShowRadius " + id + " \"\" \"\"");
        Assert.Contains("Command TestShowRadius: Success", s.Text);
        // Views draw nothing here: the dots are read from the command's conduit, made as the command makes
        // it from the picked brep's faces.
        var type = typeof(global::Commands.Commands.PointCommand).Assembly.GetType("Commands.Commands.Developer.TestShowRadiusCommand+RadiusDisplayConduit");
        var faces = new ObjRef(s.Doc.Objects.FindId(id)).Brep().Faces.ToList();
        var conduit = Activator.CreateInstance(type, new object[] { faces, s.Doc.ModelDistanceDisplayPrecision });
        // `_dots` holds the computed label positions and texts even though nothing is drawn.
        var dots = (System.Collections.Generic.List<(Point3d Point, string Label)>)type.GetField("_dots", System.Reflection.BindingFlags.NonPublic | System.Reflection.BindingFlags.Instance).GetValue(conduit);
        var dot = Assert.Single(dots);
        // One face gives one dot. At the session's display precision the radius 5 prints as
        // "5.000".
        Assert.Equal("5.000", dot.Label);
        // The dot lies on the sphere, 5 from its centre at (10,0,0).
        Assert.Equal(5.0, dot.Point.DistanceTo(sphere.Center), 6);
      }
    }

    [Fact]
    public void HiddenLineSegmentsAddTheBoxAndItsVisibleEdges()
    {
      using (var s = new CommandsTests.Session())
      {
        s.Run("TestHiddenLineSegments");
        // Seen from the top, the four edges along world Z are seen end-on; the other eight are drawn.
        Assert.Contains("8 visible curves were added.", s.Text);
        Assert.Single(s.Doc.Objects.Select(o => o.Geometry).OfType<Brep>());
        // Exactly one brep and eight curves: the box plus its eight drawn edges.
        Assert.Equal(8, s.Doc.Objects.Select(o => o.Geometry).OfType<Curve>().Count());
        Assert.Contains("from Object Box1 is a Crease from BrepEdge", s.Text);
      }
    }

    [Fact]
    public void RibbonOffsetSdkAddsTheOffsetItsProfilesAndTheRibbon()
    {
      using (var s = new CommandsTests.Session())
      {
        var id = s.Doc.Objects.AddLine(new Point3d(0, -10, 0), new Point3d(0, 10, 0));
        s.Doc.Objects.Select(id);
        s.Run("TestRibbonOffsetSDK");
        Assert.Contains("Command TestRibbonOffsetSDK: Success", s.Text);
        var curves = s.Doc.Objects.Where(o => o.Id != id).Select(o => o.Geometry).OfType<Curve>().ToArray();
        // Two profiles and the offset, 6 toward the location at (50,0,0).
        Assert.Equal(3, curves.Length);
        // The offset is the last curve in document order; both its ends sit at x = 6.
        var offset = curves.Last();
        Assert.Equal(6.0, offset.PointAtStart.X, 6);
        Assert.Equal(6.0, offset.PointAtEnd.X, 6);
        Assert.Single(s.Doc.Objects.Select(o => o.Geometry).OfType<Brep>());

        s.Doc.Objects.UnselectAll();
        s.Run("TestRibbonOffsetSDK");
        // With nothing selected the command cancels instead of asking for a curve.
        Assert.Contains("Command TestRibbonOffsetSDK: Cancel", s.Text);
      }
    }
  }
}
