/*
 * Holds a hidden test command that assigns a material with a random 10 by 10 in-memory bitmap
 * texture to a picked Brep, plus the texture and evaluator that draw it. The command builds a
 * basic render material, puts a MemoryBitmapTexture in its bitmap-texture slot, adds the material
 * to the document, edits the texture's mapping inside a change bracket, then assigns the material
 * to the object. At render time the texture hands its Bitmap to a MemoryBitmapEvaluator, which
 * wraps UV coordinates into the image and returns the nearest pixel.
 */
using Rhino.Commands;
using Rhino.DocObjects;
using Rhino.Display;
using Rhino.Geometry;
using Rhino.Input;
using Rhino.Input.Custom;
using Rhino.Render;
using System;
using System.Drawing;
using System.Runtime.InteropServices;
using Command = Rhino.Commands.Command;

namespace Commands.Commands.Developer
{

  public static class SylelixData
  {
    public static Bitmap CreateMemoryBitmap()
    {
      int width = 10;
      int height = width;
      var rnd = new Random();
      var pic = new Bitmap(width, height);
      for (var x = 0; x < width; x++)
      {
        for (var y = 0; y < height; y++)
        {
          // Next(255) yields 0 to 254, so no channel reaches full intensity; alpha is left opaque
          // by this FromArgb overload.
          pic.SetPixel(x, y, Color.FromArgb(rnd.Next(255), rnd.Next(255), rnd.Next(255)));
        }
      }
      return pic;
    }

    /// <summary>
    /// Keeps the sign of the input: 2.75 gives 0.75 and -1.25 gives -0.25.
    /// </summary>
    public static double Fraction(this double nr)
    {
      return nr >= 0 ? nr - Math.Floor(nr) : nr - Math.Ceiling(nr);
    }

    public static double Floor(this double nr)
    {
      return Math.Floor(nr);
    }


  }


  [Rhino.Commands.CommandStyle(Style.Hidden)]
  public class TestSylelixMemoryTexture : Command
  {
    public override string EnglishName => "TestSylelixMemoryTexture";

    protected override Result RunCommand(Rhino.RhinoDoc doc, RunMode mode)
    {
      if (RhinoGet.GetOneObject("Select object", false, ObjectType.Brep, out ObjRef objref) == Result.Success)
      {
        MemoryBitmapTexture tex = new MemoryBitmapTexture()
        {
          BitmapTexture = SylelixData.CreateMemoryBitmap()
        };

        var mat = new Material { Name = "Testing MemoryBitmapTexture" };
        var render_mat = RenderMaterial.CreateBasicMaterial(mat, doc);
        // The slot is switched on at amount 100 so the texture feeds the bitmap-texture channel at
        // full strength.
        render_mat.SetChild(tex, "bitmap-texture");
        render_mat.SetChildSlotOn("bitmap-texture", true, RenderContent.ChangeContexts.Program);
        render_mat.SetChildSlotAmount("bitmap-texture", 100.0, RenderContent.ChangeContexts.Program);
        render_mat.GetTextureFromUsage(RenderMaterial.StandardChildSlots.PbrSubsurface);
        render_mat.DocumentAssoc = doc;
        var hashBefore = render_mat.RenderHash;
        doc.RenderMaterials.Add(render_mat);

        // Projection and repeat edits are grouped between BeginChange and EndChange in the Program
        // context, after the material is already in the document.
        tex.BeginChange(RenderContent.ChangeContexts.Program);
        tex.SetProjectionMode(TextureProjectionMode.WcsBox, RenderContent.ChangeContexts.Program);
        tex.SetRepeat(new Vector3d(1, 1, 0), RenderContent.ChangeContexts.Program);
        tex.EndChange();

        var hashAfter = render_mat.RenderHash;

        var obj = objref.Object();
        obj.RenderMaterial = render_mat;
        obj.CommitChanges();

        return Result.Success;
      }
      return Result.Failure;
    }
  }

  class MemoryBitmapEvaluator : TextureEvaluator
  {
    public Bitmap BitmapTexture { get; set; }

    public MemoryBitmapEvaluator(RenderTexture.TextureEvaluatorFlags evaluatorFlags) : base(evaluatorFlags)
    {
    }

    /// <summary>
    /// Static, so one lock is shared by every evaluator, and GetPixel calls on any bitmap run one
    /// at a time.
    /// </summary>
    private static readonly object locker = new object();

    public override Color4f GetColor(Point3d uvw, Vector3d duvwdx, Vector3d duvwdy)
    {
      // AliceBlue is only the starting value; it is overwritten by the sampled pixel inside the
      // lock.
      Color color = Color.AliceBlue;
      lock (locker)
      {
        // Fraction maps u into (-1, 1), and negatives wrap into [0, 1); for u = 0.55 on a width of 10, x
        // = 5.
        var x = Math.Max(0, Math.Min((int)((uvw.X.Fraction() + 1).Fraction() * BitmapTexture.Width), BitmapTexture.Width));
        // Same wrap for v: -0.25 becomes 0.75, which gives row 7 on a height of 10.
        var y = Math.Max(0, Math.Min((int)((uvw.Y.Fraction() + 1).Fraction() * BitmapTexture.Height), BitmapTexture.Height));
        color = BitmapTexture.GetPixel(x, y);
      }

      return new Color4f(color);
    }
  }


  [Guid("34D9AC50-B958-476B-82D4-50F4DA1A5511")]
  [CustomRenderContent("", false, "General", false, false, false, Category = "image-based", IsElevated = false, IsBuiltIn = true, ImageBased = true, IsPrivate = true)] // Will be invisible in the normal user interface.
  public class MemoryBitmapTexture : RenderTexture
  {


    public Bitmap BitmapTexture { get; set; }

    public MemoryBitmapTexture()
    {
      ModifyRenderContentStyles(RenderContentStyles.LocalMapping, RenderContentStyles.StandardPageFlowTexture);

      SetProjectionMode(TextureProjectionMode.WcsBox, ChangeContexts.Program);
      SetRepeat(new Vector3d(1, 1, 1), ChangeContexts.Program);
      SetRotation(new Vector3d(0, 0, 0), ChangeContexts.Program);
    }

    /// <summary>
    /// Each call gets a new evaluator that holds a reference to this texture's Bitmap; with no
    /// bitmap set there is nothing to evaluate and null is returned.
    /// </summary>
    public override TextureEvaluator CreateEvaluator(TextureEvaluatorFlags evaluatorFlags)
    {
      var bitmap = BitmapTexture;

      if (bitmap == null)
        return null;

      return new MemoryBitmapEvaluator(evaluatorFlags)
      {
        BitmapTexture = bitmap
      };
    }

    public override (int width, int height, int depth)? PixelSize2 => BitmapTexture is Bitmap bitmap ? ((int, int, int)?)(bitmap.Width, bitmap.Height, 0) : null;

    public override string TypeName => Rhino.UI.Localization.LocalizeString("MemoryBitmap texture", 1402);

    public override string TypeDescription => Rhino.UI.Localization.LocalizeString("MemoryBitmap texture that is able to read from in-memory Bitmap objects", 1403);
  }
}
