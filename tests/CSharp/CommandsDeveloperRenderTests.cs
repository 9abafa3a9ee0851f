/*
 * Each test adds meshes, render materials or textures, runs a render-related developer command
 * with the object id typed on its command line, and checks the printed text, texture coordinates,
 * mappings, files or render tables it produces. Commands that show a dialog are answered from a
 * HeadlessPlatform.Showing handler that picks list entries and presses buttons, and that handler
 * is removed in finally. Tests that write folders or files on disk delete them in finally as well.
 * AddQuad supplies the single-quad meshes that several tests work on.
 */
using System;
using System.IO;
using System.Linq;
using Rhino.DocObjects;
using Rhino.Geometry;
using Rhino.Render;
using Xunit;

namespace Tests
{
  /// <summary>Developer commands of part 003 on render content, texture mappings and image resources, run from the
  /// host's command registry.</summary>
  [Collection("Host commands")]
  public class CommandsDeveloperRenderTests
  {
    /// <summary>
    /// Builds one 2 × 2 quad on world XY. When asked, it gives each vertex the texture coordinate
    /// (x / 2, y / 2), so the corners land on 0 and 1; for example, vertex (2, 0) maps to (1, 0).
    /// It returns the id of the new mesh object.
    /// </summary>
    static Guid AddQuad(CommandsTests.Session s, bool withTextureCoordinates)
    {
      var mesh = Mesh.CreateFromPlane(Plane.WorldXY, new Interval(0, 2), new Interval(0, 2), 1, 1);
      if (withTextureCoordinates)
        foreach (var v in mesh.Vertices) mesh.TextureCoordinates.Add(v.X / 2, v.Y / 2);
      return s.Doc.Objects.AddMesh(mesh);
    }

    [Fact]
    public void MappingChannelCommandsReadTheObjectsMappingsForItsTextures()
    {
      using (var s = new CommandsTests.Session())
      {
        var id = AddQuad(s, false);
        var obj = s.Doc.Objects.FindId(id);
        // A planar mapping over the quad's own 2 × 2 extent, with z from −1 to 1. It is set on
        // mapping channel 2 of the object only.
        var plane = TextureMapping.CreatePlaneMapping(Plane.WorldXY, new Interval(0, 2), new Interval(0, 2), new Interval(-1, 1));
        obj.SetTextureMapping(2, plane);

        // Render material: a diffuse texture on channel 2 (mapped) and a bump texture on channel 5 (no mapping there).
        var rm = RenderMaterial.CreateBasicMaterial(new Material { Name = "Checks" });
        var diffuse = RenderTexture.NewBitmapTexture("checks.png", s.Doc);
        // Channel 2 has a mapping on the object and channel 5 has none, so the command's report
        // differs between the two textures.
        diffuse.SetMappingChannel(2, RenderContent.ChangeContexts.Program);
        var bump = RenderTexture.NewBitmapTexture("bumps.png", s.Doc);
        bump.SetMappingChannel(5, RenderContent.ChangeContexts.Program);
        // The child slot names give the two textures their roles. No transparency child is set, so
        // the command has no transparency line to print.
        rm.SetChild(diffuse, "bitmap-texture");
        rm.SetChild(bump, "bump-texture");
        s.Doc.RenderMaterials.Add(rm);
        obj.Attributes.RenderMaterial = rm;
        obj.CommitChanges();
        s.Run("TestRHCUsedMappingChannels " + id);
        // The type printed for channel 2 is that of the plane mapping set on the object above.
        Assert.Contains("Diffuse texture uses mapping channel 2: " + TextureMappingType.PlaneMapping, s.Text);
        Assert.Contains("Bump texture uses mapping channel 5: <channel does not exist>", s.Text);
        Assert.DoesNotContain("Transparency texture", s.Text);

        // Document material with a bitmap texture on channel 2: its coordinates are cached through the plane mapping.
        var material = new Material();
        material.SetBitmapTexture(new Texture { FileName = "checks.png", MappingChannelId = 2 });
        // MaterialFromObject makes the object use this document material rather than its layer's,
        // and the cached-coordinate commands read that material.
        obj.Attributes.MaterialIndex = s.Doc.Materials.Add(material);
        obj.Attributes.MaterialSource = ObjectMaterialSource.MaterialFromObject;
        obj.CommitChanges();
        s.Run("TestRHCMeshCachedTCs " + id);
        // Count 4 is the quad's vertex count, and the Id is the plane mapping's, found through the
        // texture's channel 2.
        Assert.Contains("Count 4, Id " + plane.Id, s.Text);
        s.Run("TestRHCTextureProjection " + id);
        Assert.Contains("Projection mode is MappingChannel", s.Text);
        var cached = s.Doc.Objects.FindId(id).GetMeshes(MeshType.Render)[0];
        cached.SetCachedTextureCoordinatesFromMaterial(obj, material);
        // Cached coordinates are 3D points. The mapping's z range −1..1 sends z = 0 to (0 − (−1))
        // / 2 = 0.5, which is why the corner is expected at z 0.5.
        var tcs = cached.GetCachedTextureCoordinates(obj, material.GetTextures()[0]);
        // The plane mapping spans the quad: its corner (2,2) maps to (1,1).
        Assert.Contains(tcs.Points, p => p.DistanceTo(new Point3d(1, 1, 0.5)) < 1e-9);

        // The repeat-set command copies the object and sets a mesh mapping made from the original's on channel 1.
        obj.SetTextureMapping(1, TextureMapping.CreateCustomMeshMapping(Mesh.CreateFromPlane(Plane.WorldXY, new Interval(0, 1), new Interval(0, 1), 1, 1)));
        // The trailing "" ends the command after the pick. The copy it adds is the only other
        // object, which lets Single find it.
        s.Run("TestRHCRepeatSetTextureMapping " + id + " \"\"");
        Assert.Contains("New Object Set rebuild TextureMapping AGAIN.", s.Text);
        var copy = s.Doc.Objects.Single(o => o.Id != id);
        // The mapping type read on the copy's channel 1 is MeshMappingPrimitive, where the
        // original held the custom mesh mapping set just above.
        Assert.Equal(TextureMappingType.MeshMappingPrimitive, copy.GetTextureMapping(1).MappingType);
      }
    }

    [Fact]
    public void UnwrapLaysABoxFlatIntoTheUnitSquareAtOneScale()
    {
      using (var s = new CommandsTests.Session())
      {
        // A 2 × 1 × 1 box with one quad per side, so faces of area 2 and of area 1 both occur.
        var box = Mesh.CreateFromBox(new BoundingBox(new Point3d(0, 0, 0), new Point3d(2, 1, 1)), 1, 1, 1);
        var id = s.Doc.Objects.AddMesh(box);
        s.Run("TestRHCUnwrapMesh " + id);
        Assert.Contains("TestRHCUnwrapMesh: Success", s.Text);
        // The unwrapped result is a new object, found as the only one whose id differs from the
        // input's.
        var mesh = (Mesh)s.Doc.Objects.Single(o => o.Id != id).Geometry;
        // The closed box folds: each face is laid flat on its own, with vertices of its own.
        Assert.Equal(6, mesh.Faces.Count);
        Assert.Equal(24, mesh.Vertices.Count);
        Assert.Equal(mesh.Vertices.Count, mesh.TextureCoordinates.Count);
        Assert.All(mesh.TextureCoordinates, t => Assert.True(t.X >= 0 && t.X <= 1 && t.Y >= 0 && t.Y <= 1));
        // One scale for all faces: the flat area over the face area is the same for each.
        var ratios = Enumerable.Range(0, 6).Select(i =>
        {
          var f = mesh.Faces[i];
          Point2f a = mesh.TextureCoordinates[f.A], b = mesh.TextureCoordinates[f.B], c = mesh.TextureCoordinates[f.C], d = mesh.TextureCoordinates[f.D];
          // Half the cross product of the diagonals gives a quad's area. For a unit square a(0,0)
          // b(1,0) c(1,1) d(0,1): 1·1 − (−1)·1 = 2, and 2 / 2 = 1.
          double flat = Math.Abs((c.X - a.X) * (d.Y - b.Y) - (d.X - b.X) * (c.Y - a.Y)) / 2;
          Point3d pa = mesh.Vertices[f.A], pb = mesh.Vertices[f.B], pc = mesh.Vertices[f.C], pd = mesh.Vertices[f.D];
          // The same diagonal formula in 3D gives the face's area; the result is the flat area
          // divided by that 3D area.
          return flat / (Vector3d.CrossProduct(pc - pa, pd - pb).Length / 2);
        }).ToArray();
        // All ratios must match the first to 6 decimals, and 332 rules out the case where every
        // face collapsed to zero.
        Assert.All(ratios, r => Assert.Equal(ratios[0], r, 6));
        Assert.True(ratios[0] > 0);
      }
    }

    [Fact]
    public void PaintTextureKeepsItsCanvasInTheCacheWhilePaintingOnly()
    {
      using (var s = new CommandsTests.Session())
      {
        var bare = AddQuad(s, false);
        // A quad without texture coordinates is refused with a message and nothing is painted.
        s.Run("TestPaintTexture " + bare);
        Assert.Contains("That mesh has no texture coordinates. Run Unwrap on it first.", s.Text);

        var id = AddQuad(s, true);
        // The typed point 1,1,0 is the centre of the 2 × 2 quad.
        s.Run("TestPaintTexture " + id + " 1,1,0");
        // The cache line is printed while the command runs; afterwards the same canvas name must
        // be missing from TextureCache.
        Assert.Contains("TextureCache: Contains=True Size={Width=1024, Height=1024}", s.Text);
        Assert.Contains("TestPaintTexture: Success", s.Text);
        // The canvas is dropped and the mesh shown again when the command ends.
        Assert.False(Rhino.Display.TextureCache.Contains("TestPaintTexture_canvas"));
        Assert.False(s.Doc.Objects.FindId(id).IsHidden);
      }
    }

    [Fact]
    public void ContentInstanceBrowserOffersMaterialsAndTexturesAndKeepsTheChoice()
    {
      using (var s = new CommandsTests.Session())
      {
        var red = RenderMaterial.CreateBasicMaterial(new Material { Name = "Red" });
        var blue = RenderMaterial.CreateBasicMaterial(new Material { Name = "Blue" });
        var wood = RenderTexture.NewBitmapTexture("wood.png", s.Doc);
        s.Doc.RenderMaterials.Add(red);
        s.Doc.RenderMaterials.Add(blue);
        s.Doc.RenderTextures.Add(wood);
        // shown records the item texts of each browser opened, and selected records the key
        // already selected when each one opened.
        var shown = new System.Collections.Generic.List<string[]>();
        var selected = new System.Collections.Generic.List<string>();
        bool cancelLast = false;
        EventHandler<Eto.Headless.ShowingEventArgs> answer = (sender, e) =>
        {
          // Other widgets and dialogs with another title pass through unanswered.
          if (!(e.Widget is Eto.Forms.Dialog<bool> dialog) || dialog.Title != "Content Instance Browser") return;
          var list = dialog.Children.OfType<Eto.Forms.ListBox>().Single();
          shown.Add(list.Items.Select(i => i.Text).ToArray());
          selected.Add(list.SelectedKey);
          // The first browser (no buttons) picks Blue; the others keep it and press their buttons.
          if (shown.Count == 1) { list.SelectedKey = blue.Id.ToString(); dialog.Close(); return; }
          var press = cancelLast && shown.Count == 3 ? "Cancel" : "OK";
          dialog.Children.OfType<Eto.Forms.Button>().Single(b => b.Text == press).PerformClick();
        };
        Eto.Headless.HeadlessPlatform.Showing += answer;
        try
        {
          s.Run("TestContentInstanceBrowser");
          Assert.Contains("TestContentInstanceBrowser: Success", s.Text);
          // Materials come first in the order they were added, then the texture, named from its
          // file "wood.png".
          Assert.Equal(new[] { "Red (material)", "Blue (material)", "wood (texture)" }, shown[0]);
          // The choice made in one browser is selected in the next.
          Assert.Equal(new[] { null, blue.Id.ToString(), blue.Id.ToString() }, selected.ToArray());

          // The lists are cleared and cancelLast is set, so the second run's third browser cancels
          // and the command reports Cancel.
          shown.Clear(); selected.Clear(); cancelLast = true;
          s.Run("TestContentInstanceBrowser");
          Assert.Contains("TestContentInstanceBrowser: Cancel", s.Text);
        }
        finally { Eto.Headless.HeadlessPlatform.Showing -= answer; }
      }
    }

    [Fact]
    public void RestoreRenderContentCopiesTheShippedTexturesOrSaysWhereItFailed()
    {
      using (var s = new CommandsTests.Session())
      {
        // A content manager of type RenderTexture supplies the folders the command copies from and
        // to.
        var manager = new Rhino.ContentManager.ContentManager { Type = Rhino.ContentManager.ContentManagerType.RenderTexture };
        var source = manager.SourceContentPath;
        var target = Path.Combine(manager.TargetContentPath, "RestoreTestWood.png");
        // Removing the source folder first forces the failing path, with its "Error restoring"
        // line.
        if (Directory.Exists(source)) Directory.Delete(source, true);
        try
        {
          s.Run("TestRestoreRenderContent");
          Assert.Contains("Error restoring to " + manager.TargetContentPath, s.Text);
          Assert.Contains("TestRestoreRenderContent: Failure", s.Text);

          Directory.CreateDirectory(source);
          // Three known bytes are written, so the copy can be compared byte for byte with the file
          // in the target folder.
          File.WriteAllBytes(Path.Combine(source, "RestoreTestWood.png"), new byte[] { 1, 2, 3 });
          s.Run("TestRestoreRenderContent");
          Assert.Contains("Content restored to " + manager.TargetContentPath, s.Text);
          Assert.Equal(new byte[] { 1, 2, 3 }, File.ReadAllBytes(target));
        }
        finally
        {
          // Both the parent of the source folder and the copied file are removed, so later runs
          // start from the same state.
          if (Directory.Exists(Path.GetDirectoryName(source))) Directory.Delete(Path.GetDirectoryName(source), true);
          if (File.Exists(target)) File.Delete(target);
        }
      }
    }

    [Fact]
    public void ImageResourcesBrowseAndDumpTheLoadedSvgIcons()
    {
      using (var s = new CommandsTests.Session())
      {
        // Each ImageIdMap value pairs a file name with a resource path; Single needs exactly one
        // entry named RenderTestIcon.svg.
        var icon = Rhino.UI.ImageResources.ImageIdMap.Single(kv => kv.Value.Item1 == "RenderTestIcon.svg");
        Assert.Equal("Tests.CSharp:Tests.Resources.RenderTestIcon.svg", icon.Value.Item2);
        Assert.Contains("#336699", Rhino.UI.ImageResources.SvgFromResourceId(icon.Key));
        // Dark mode turns the lightness over: black strokes become white.
        Assert.Contains("#ffffff", Rhino.UI.ImageResources.SvgFromResourceId(icon.Key, true));

        // The handler answers only the bitmap selection dialog, selecting the icon by its key and
        // pressing OK.
        EventHandler<Eto.Headless.ShowingEventArgs> answer = (sender, e) =>
        {
          if (!(e.Widget is Eto.Forms.Dialog<bool> dialog) || dialog.Title != "Select tool-bar bitmap") return;
          dialog.Children.OfType<Eto.Forms.ListBox>().Single().SelectedKey = icon.Key.ToString();
          dialog.Children.OfType<Eto.Forms.Button>().Single(b => b.Text == "OK").PerformClick();
        };
        Eto.Headless.HeadlessPlatform.Showing += answer;
        try { s.Run("TestImageResourcesBrowser"); }
        finally { Eto.Headless.HeadlessPlatform.Showing -= answer; }
        // The printed line carries the key and both parts of the map entry.
        Assert.Contains("Selected->(" + icon.Key + ")->(RenderTestIcon.svg, Tests.CSharp:Tests.Resources.RenderTestIcon.svg)", s.Text);

        // The dump folder on the desktop is named after the size typed; 17 is used for both the
        // folder name and the pixel size checked.
        var folder = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.Desktop), "rhino_bitmaps_17");
        try
        {
          // Each icon is written as a light PNG and a "_dark" PNG, both 17 × 17. The folder is
          // deleted in finally even if an image is missing.
          s.Run("TestDumpPngs 17");
          foreach (var name in new[] { "RenderTestIcon.png", "RenderTestIcon_dark.png" })
            using (var image = System.Drawing.Image.FromFile(Path.Combine(folder, name)))
              Assert.Equal(new System.Drawing.Size(17, 17), image.Size);
        }
        finally { if (Directory.Exists(folder)) Directory.Delete(folder, true); }
      }
    }
  }
}
