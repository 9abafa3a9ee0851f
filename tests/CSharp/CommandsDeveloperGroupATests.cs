/*
 * Drives developer commands through typed command lines and checks their effect on the session's
 * document, settings and output text. Some tests touch process-wide state: the clipping-plane view
 * model's static id list, the dim-style cycle field reached by reflection, and the headless
 * Showing event. Those tests save the state first and restore it in a finally, because all of them
 * share the "Host commands" collection. Commands that open a dialog are answered by a Showing
 * handler that fills in and clicks the headless widgets as a user would.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using Rhino.DocObjects;
using Rhino.Geometry;
using Rhino.Render;
using Xunit;

namespace Tests
{
  /// <summary>Developer commands of part 003 (gumballs, textures, clipping planes...), run from the host's command registry.</summary>
  [Collection("Host commands")]
  public class CommandsDeveloperGroupATests
  {
    [Fact]
    public void GumballsDragTheNearestGumballUntilEnter()
    {
      using (var s = new CommandsTests.Session())
      {
        // The curve's id is the first answer; the rest of the line is drag points, then an empty
        // string for Enter.
        var crv = s.Doc.Objects.AddCurve(new LineCurve(new Point3d(10, 0, 0), new Point3d(20, 0, 0)));
        // Gumball 0 sits at the origin, gumball 1 at the curve's middle (15,0,0).
        s.Run("TestGumballs " + crv + " 15,5,0 0,0,3 15,5,2 \"\"");
        // Drag amounts are distances from the picked gumball to the drag point: 15,5,0 is 5 from
        // (15,0,0), and 0,0,3 is 3 from the origin.
        Assert.Contains("Picked gumball 1, Mode: TranslateFree, Amount: 5", s.Text);
        Assert.Contains("Picked gumball 0, Mode: TranslateFree, Amount: 3", s.Text);
        // Gumball 1 moved to 15,5,0 with the first drag, so the third one starts from there.
        Assert.Contains("Picked gumball 1, Mode: TranslateFree, Amount: 2", s.Text);
        Assert.Contains("No gumball picked", s.Text);
        Assert.Contains("Command TestGumballs: Success", s.Text);
      }
    }

    [Fact]
    public void GumballsCancelWithoutACurve()
    {
      using (var s = new CommandsTests.Session())
      {
        // With no arguments there is no curve to pick, so the command ends without any pick and
        // without reporting Success.
        s.Run("TestGumballs");
        Assert.DoesNotContain("Picked gumball", s.Text);
        Assert.DoesNotContain("Command TestGumballs: Success", s.Text);
      }
    }

    [Fact]
    public void SylelixMemoryTextureGivesTheBrepARenderMaterialWithTheBitmap()
    {
      using (var s = new CommandsTests.Session())
      {
        // A unit box brep gives the command an object to which it can assign the material.
        var id = s.Doc.Objects.AddBrep(Brep.CreateFromBox(new BoundingBox(0, 0, 0, 1, 1, 1)));
        s.Run("TestSylelixMemoryTexture " + id);
        var mat = s.Doc.Objects.FindId(id).RenderMaterial;
        Assert.NotNull(mat);
        Assert.Equal("Testing MemoryBitmapTexture", mat.Name);
        // The material must also be in the document's render material table, not only attached to
        // the object.
        Assert.Contains(s.Doc.RenderMaterials, m => m.Id == mat.Id);
        var tex = mat.GetTextureFromUsage(RenderMaterial.StandardChildSlots.Diffuse);
        Assert.Equal("MemoryBitmapTexture", tex.GetType().Name);
        Assert.True(mat.ChildSlotOn("bitmap-texture"));
        // A 10 by 10 bitmap, with 0 as the third value of the size.
        Assert.Equal((10, 10, 0), tex.PixelSize2.Value);
        // The evaluator samples the bitmap: u = 0.55 is column 5, v = 0.25 row 2.
        var bitmap = (System.Drawing.Bitmap)tex.GetType().GetProperty("BitmapTexture").GetValue(tex);
        var colour = tex.CreateEvaluator(RenderTexture.TextureEvaluatorFlags.Normal).GetColor(new Point3d(0.55, 0.25, 0), Vector3d.Zero, Vector3d.Zero);
        // Both sides are compared as ARGB integers, since the evaluator returns a Color4f
        // converted with AsSystemColor.
        Assert.Equal(bitmap.GetPixel(5, 2).ToArgb(), colour.AsSystemColor().ToArgb());
      }
    }

    [Fact]
    public void SylelixMemoryTextureTilesForNegativeCoordinates()
    {
      using (var s = new CommandsTests.Session())
      {
        var id = s.Doc.Objects.AddBrep(Brep.CreateFromBox(new BoundingBox(0, 0, 0, 1, 1, 1)));
        s.Run("TestSylelixMemoryTexture " + id);
        var tex = s.Doc.Objects.FindId(id).RenderMaterial.GetTextureFromUsage(RenderMaterial.StandardChildSlots.Diffuse);
        // The bitmap is reached by reflection through a BitmapTexture property, because it is not
        // reached through the RenderTexture type; its pixel is the reference colour.
        var bitmap = (System.Drawing.Bitmap)tex.GetType().GetProperty("BitmapTexture").GetValue(tex);
        // u = -0.45 is u = 0.55 of the tile before: column 5; v = -0.75 is v = 0.25: row 2.
        var colour = tex.CreateEvaluator(RenderTexture.TextureEvaluatorFlags.Normal).GetColor(new Point3d(-0.45, -0.75, 0), Vector3d.Zero, Vector3d.Zero);
        Assert.Equal(bitmap.GetPixel(5, 2).ToArgb(), colour.AsSystemColor().ToArgb());
      }
    }

    [Fact]
    public void AddGuideNetStoresTheGuidesInTheDocumentAndReadsThemBack()
    {
      using (var s = new CommandsTests.Session())
      {
        // Guides kept under the old key are moved to the new one and kept before the new guide.
        s.Doc.Strings.SetString("RhinoGuides", "1,2,3 4,5,6 2");
        // Two guides are typed as point pairs, each pair a from and a to point; the empty string
        // ends the input.
        s.Run("TestAddGuideNet 0,0,0 10,0,0 0,5,0 0,5,7.5 \"\"");
        Assert.Null(s.Doc.Strings.GetValue("RhinoGuides"));
        // Each guide is "from to space" (1: model space; the old one was in page space, 2).
        Assert.Equal("1,2,3 4,5,6 2 0,0,0 10,0,0 1 0,5,0 0,5,7.5 1", s.Doc.Strings.GetValue(".RhinoGuides"));
        Assert.True(Rhino.ApplicationSettings.SmartTrackSettings.UseSmartTrack);
      }
    }

    [Fact]
    public void TextStringDialogReplacesTheTextOfThePickedAnnotation()
    {
      using (var s = new CommandsTests.Session())
      {
        // The text starts as "Old", so the change to the new text is visible.
        var id = s.Doc.Objects.AddText(TextEntity.Create("Old", Plane.WorldXY, s.Doc.DimStyles.Current, false, 0, 0));
        string shownPlain = null;
        // The handler plays the user: it writes into the first text area, clicks Update, reads the
        // fourth area as the plain text shown, then presses OK.
        EventHandler<Eto.Headless.ShowingEventArgs> answer = (sender, e) =>
        {
          if (!(e.Widget is Rhino.UI.Forms.CommandDialog dialog)) return;
          var areas = dialog.Children.OfType<Eto.Forms.TextArea>().ToList();
          areas[0].Text = "New text";
          dialog.Children.OfType<Eto.Forms.Button>().First(b => b.Text == "Update").PerformClick();
          shownPlain = areas[3].Text;
          dialog.OkButton.PerformClick();
        };
        // Attached only around the run and removed in the finally, so it cannot answer dialogs of
        // later tests.
        Eto.Headless.HeadlessPlatform.Showing += answer;
        try { s.Run("TestTextString " + id); }
        finally { Eto.Headless.HeadlessPlatform.Showing -= answer; }
        Assert.Equal("New text", ((TextEntity)s.Doc.Objects.FindId(id).Geometry).PlainText);
        Assert.Equal("New text", shownPlain);
      }
    }

    [Fact]
    public void ReselectClippingPlanesSelectsTheIdsThePropertiesPageHeld()
    {
      using (var s = new CommandsTests.Session())
      {
        // Two points with only b listed: a staying unselected shows that the command selects just
        // the listed ids.
        var a = s.Doc.Objects.AddPoint(new Point3d(0, 0, 0));
        var b = s.Doc.Objects.AddPoint(new Point3d(1, 0, 0));
        // SelectedClippingPlaneIds is static, so its value is saved here and put back in the
        // finally for the other tests.
        var saved = Rhino.UI.ViewModels.ClippingPlaneObjectPropertiesViewModel.SelectedClippingPlaneIds;
        try
        {
          // With a null list the command has nothing to select, so the selection stays empty.
          Rhino.UI.ViewModels.ClippingPlaneObjectPropertiesViewModel.SelectedClippingPlaneIds = null;
          s.Run("TestReselectClippingPlanes");
          Assert.Empty(s.Doc.Objects.GetSelectedObjects(false, false));
          Rhino.UI.ViewModels.ClippingPlaneObjectPropertiesViewModel.SelectedClippingPlaneIds = new List<Guid> { b };
          s.Run("TestReselectClippingPlanes");
          Assert.Equal(new[] { b }, s.Doc.Objects.GetSelectedObjects(false, false).Select(o => o.Id).ToArray());
        }
        finally { Rhino.UI.ViewModels.ClippingPlaneObjectPropertiesViewModel.SelectedClippingPlaneIds = saved; }
      }
    }

    [Fact]
    public void ClippingPlaneDimStyleGivesThePlaneTheNextBuiltInStyleEachRun()
    {
      using (var s = new CommandsTests.Session())
      {
        // The cycle position is kept between runs; it starts at 0 as at the host's start.
        var cycle = typeof(global::Commands.Commands.Developer.TestClippingPlaneDimStyle).GetField("dimStyleIndex", System.Reflection.BindingFlags.NonPublic | System.Reflection.BindingFlags.Static);
        // The static cycle position is saved and put back in the finally, so tests after this one
        // see the position they had before it.
        var savedCycle = cycle.GetValue(null);
        try
        {
          cycle.SetValue(null, 0);
          // TestAddClippingPlane adds the plane whose id is passed to each of the four dim-style
          // runs.
          s.Run("TestAddClippingPlane");
          var plane = s.Doc.Objects.OfType<ClippingPlaneObject>().First();
          for (int run = 0; run < 4; run++)
            s.Run("TestClippingPlanbeDimStyle " + plane.Id);
          // The runs add no clipping planes, so the count stays at what TestAddClippingPlane left.
          Assert.Equal(2, s.Doc.Objects.OfType<ClippingPlaneObject>().Count());
          Assert.Equal(4, System.Text.RegularExpressions.Regex.Matches(s.Text, "Command TestClippingPlanbeDimStyle: Success").Count);
          var builtIn = s.Doc.DimStyles.BuiltInStyles;
          var current = System.Text.RegularExpressions.Regex.Matches(s.Text, "The current dimstyle id is (\\S+)").Cast<System.Text.RegularExpressions.Match>().Select(m => m.Groups[1].Value).ToArray();
          // Each run's (id, index) pair, in run order.
          var given = System.Text.RegularExpressions.Regex.Matches(s.Text, "The new dimstyle id is (\\S+) \\(index (\\d+)\\)").Cast<System.Text.RegularExpressions.Match>().Select(m => (m.Groups[1].Value, m.Groups[2].Value)).ToArray();
          // Starting from 0, each run steps the index before using it, so four runs give 1, 2, 3,
          // 4, the built-in styles at those positions.
          Assert.Equal(new[] { "1", "2", "3", "4" }, given.Select(g => g.Item2).ToArray());
          Assert.Equal(Enumerable.Range(1, 4).Select(i => builtIn[i].Id.ToString()).ToArray(), given.Select(g => g.Item1).ToArray());
          // Each run reports as current the built-in style the run before gave the plane.
          Assert.Equal(given.Take(3).Select(g => g.Item1).ToArray(), current.Skip(1).ToArray());
          // After the fourth run the plane holds built-in style 4.
          Assert.Equal(builtIn[4].Id, ((ClippingPlaneObject)s.Doc.Objects.FindId(plane.Id)).ClippingPlaneGeometry.DimensionStyleId);
        }
        finally { cycle.SetValue(null, savedCycle); }
      }
    }
  }
}
