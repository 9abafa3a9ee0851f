/*
 * Paints on a selected mesh through a named texture-cache entry. The command checks that the mesh
 * has one texture coordinate per vertex and fills a bitmap with a checkerboard. It registers the
 * bitmap under a fixed name and binds a display material to it. While GetPoint runs, each dynamic
 * draw maps the constrained cursor point to UV, stamps a translucent dab into the bitmap, sets the
 * cache entry again and draws the mesh shaded. The original object stays hidden during painting
 * and is shown again afterwards, and the cache entry, material and bitmap are released whatever
 * the Get result was.
 */
using System;
using System.Drawing;
using System.Drawing.Drawing2D;
using Rhino;
using Rhino.Commands;
using Rhino.Display;
using Rhino.DocObjects;
using Rhino.Geometry;
using Rhino.Input;
using Rhino.Input.Custom;

namespace Commands.Commands.Developer
{
  /// <summary>
  /// A procedural texture update in the texture cache. The command draws a
  /// checkerboard into one texture keyed by its name, then, while a point is
  /// dragged across a mesh, paints into the bitmap and sets it again in the
  /// cache under the same name. The mesh is hidden while painting and drawn
  /// with a material that uses the texture.
  /// </summary>
  [CommandStyle(Style.Hidden)]
  public class TestPaintTexture : Command
  {
    /// <summary>
    /// The key shared by the cache entry and the material texture; both must use the same string.
    /// </summary>
    const string TextureName = "TestPaintTexture_canvas";
    const int Resolution = 1024;
    /// <summary>
    /// In bitmap pixels, so each dab covers a 48 by 48 square.
    /// </summary>
    const int BrushRadius = 24;

    public override string EnglishName => "TestPaintTexture";

    protected override Result RunCommand(RhinoDoc doc, RunMode mode)
    {
      Result rc = RhinoGet.GetOneObject(
        "Select a mesh to paint on", acceptNothing: false, ObjectType.Mesh,
        out ObjRef objRef);
      if (rc != Result.Success)
      {
        return rc;
      }

      Mesh mesh = objRef.Mesh();
      if (mesh is null)
      {
        return Result.Failure;
      }
      // Lookups by face vertex index below require a texture coordinate for every vertex.
      if (mesh.TextureCoordinates.Count != mesh.Vertices.Count)
      {
        RhinoApp.WriteLine("That mesh has no texture coordinates. Run Unwrap on it first.");
        return Result.Failure;
      }

      var bitmap = new Bitmap(Resolution, Resolution, System.Drawing.Imaging.PixelFormat.Format32bppArgb);
      // With 1024 pixels and 8 cells, each checker square is 128 pixels.
      FillCheckerboard(
        bitmap,
        Color.FromArgb(255, 255, 255),
        Color.FromArgb(170, 190, 210),
        cells: 8);

      // On failure the bitmap was never handed on, so it is disposed here.
      if (!TextureCache.Set(TextureName, bitmap))
      {
        RhinoApp.WriteLine("TextureCache.Set failed.");
        bitmap.Dispose();
        return Result.Failure;
      }
      RhinoApp.WriteLine(
        "TextureCache: Contains={0} Size={1}", TextureCache.Contains(TextureName), TextureCache.GetSize(TextureName));

      // One material for every update.
      var material = new DisplayMaterial(Color.FromArgb(255, 255, 255));
      material.SetBitmapTexture(TextureName, bitmap, true);

      // Hidden so that only the shaded preview with the painted texture shows during the drag.
      doc.Objects.Hide(objRef, true);
      // Keeps the mesh inside the scene bounds while its object is hidden, so the preview is not
      // cut by the view's clipping range.
      var boxConduit = new BoundingBoxConduit(mesh.GetBoundingBox(accurate: false));
      boxConduit.Enabled = true;
      doc.Views.Redraw();

      var getPoint = new GetPoint();
      getPoint.SetCommandPrompt("Drag over the mesh to paint. Press Enter when done");
      getPoint.AcceptNothing(true);
      getPoint.PermitObjectSnap(false);
      // Constraining to the mesh makes every point the cursor passes over
      // arrive here already projected onto it.
      getPoint.Constrain(mesh, false);

      // Each cursor move paints first and then draws, so every frame shows the newest dab.
      getPoint.DynamicDraw += (sender, e) => {
        if (TryGetTextureCoordinate(mesh, e.CurrentPoint, out Point2d uv))
        {
          Dab(bitmap, uv);
          // Same name, same size, same format.
          TextureCache.Set(TextureName, bitmap);
        }

        e.Display.DrawMeshShaded(mesh, material);
      };

      // The result is ignored; Enter, Escape or a picked point all go to the cleanup below.
      getPoint.Get();

      boxConduit.Enabled = false;
      doc.Objects.Show(objRef, true);

      TextureCache.Remove(TextureName);
      material.Dispose();
      bitmap.Dispose();
      doc.Views.Redraw();

      return Result.Success;
    }

    static bool TryGetTextureCoordinate(Mesh mesh, Point3d pointOnMesh, out Point2d uv)
    {
      // Point2d.Unset is the value left in uv whenever false is returned.
      uv = Point2d.Unset;
      if (!pointOnMesh.IsValid)
      {
        return false;
      }
      MeshPoint meshPoint = mesh.ClosestMeshPoint(pointOnMesh, maximumDistance: 0.0);
      if (meshPoint is null)
      {
        return false;
      }

      MeshFace face = mesh.Faces[meshPoint.FaceIndex];
      // Per-corner weights of the point within the face. A point on corner A gives t = {1, 0, 0,
      // 0}, so uv equals A's texture coordinate.
      double[] t = meshPoint.T;
      Point2f a = mesh.TextureCoordinates[face.A];
      Point2f b = mesh.TextureCoordinates[face.B];
      Point2f c = mesh.TextureCoordinates[face.C];
      Point2f d = mesh.TextureCoordinates[face.D];
      uv = new Point2d(
        a.X * t[0] + b.X * t[1] + c.X * t[2] + d.X * t[3],
        a.Y * t[0] + b.Y * t[1] + c.Y * t[2] + d.Y * t[3]);
      return true;
    }

    internal static void FillCheckerboard(Bitmap bitmap, Color a, Color b, int cells)
    {
      // Integer division; Max keeps the step at least 1 when cells exceeds the width.
      int cellSize = Math.Max(1, bitmap.Width / cells);
      using (Graphics graphics = Graphics.FromImage(bitmap))
      {
        graphics.Clear(a);
        using (var brush = new SolidBrush(b))
        {
          for (int y = 0; y < bitmap.Height; y += cellSize)
          {
            for (int x = 0; x < bitmap.Width; x += cellSize)
            {
              // Parity of the cell indices: cell (0, 0) keeps color a, and cell (1, 0) gets b.
              if (((x / cellSize) + (y / cellSize)) % 2 == 1)
              {
                graphics.FillRectangle(brush, x, y, cellSize, cellSize);
              }
            }
          }
        }
      }
    }

    static void Dab(Bitmap bitmap, Point2d uv)
    {
      // v = 0 is the bottom of the bitmap, GDI+ y = 0 is the top.
      int cx = (int)Math.Round(uv.X * bitmap.Width);
      // For uv (0.25, 0.75) on a 1024 pixel bitmap: cx = 256 and cy = round(0.25 * 1024) = 256.
      int cy = (int)Math.Round((1.0 - uv.Y) * bitmap.Height);
      using (Graphics graphics = Graphics.FromImage(bitmap))
      {
        graphics.SmoothingMode = SmoothingMode.AntiAlias;
        // Alpha 160, so overlapping dabs build up darker.
        using (var brush = new SolidBrush(Color.FromArgb(160, 200, 30, 30)))
        {
          // The square is offset by the radius so the ellipse is centered on (cx, cy); parts past
          // the edge are clipped by GDI+.
          graphics.FillEllipse(brush, cx - BrushRadius, cy - BrushRadius, BrushRadius * 2, BrushRadius * 2);
        }
      }
    }

    class BoundingBoxConduit : DisplayConduit
    {
      readonly BoundingBox _box;
      public BoundingBoxConduit(BoundingBox box) => _box = box;
      /// <summary>
      /// Adds the stored mesh box to the view's bounding box on every redraw while enabled.
      /// </summary>
      protected override void CalculateBoundingBox(CalculateBoundingBoxEventArgs e)
      {
        e.IncludeBoundingBox(_box);
      }
    }
  }
}
