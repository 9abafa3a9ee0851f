// Stand-in for the host's render texture: fields and children; its pixels are not evaluated.
using System;

namespace Rhino.Render
{
  public abstract class RenderTexture : RenderContent
  {
    public enum TextureGeneration { Allow = 0, Disallow = 1, Skip = 2 }
    [Flags]
    public enum TextureEvaluatorFlags { Normal = 0, DisableFiltering = 1, DisableLocalMapping = 2, DisableAdjustment = 4, DisableProjectionChange = 8 }

    protected RenderTexture() { }
    internal override string Kind => "texture";

    /// <summary>The file of a bitmap texture (field "filename"), or null.</summary>
    public string Filename
    {
      get { return Fields.TryGetValue("filename", out string f) ? f : null; }
      set { Fields.Set("filename", value ?? string.Empty); }
    }
    /// <summary>The texture simulated as a bitmap texture: an image texture is simulated by its own file (no other texture is rendered to a file here).</summary>
    public SimulatedTexture SimulatedTexture(TextureGeneration tg, int size, DocObjects.RhinoObject obj) { return new SimulatedTexture(Filename); }
    public bool SetFilename(string filename, RhinoDoc doc, ChangeContexts cc) { Fields.Set("filename", filename ?? string.Empty, cc); return true; }

    public bool SetProjectionMode(TextureProjectionMode value, ChangeContexts cc) { Fields.Set("rdk-texture-projection-mode", (int)value, cc); return true; }
    /// <summary>The projection mode (field "rdk-texture-projection-mode"); mapping channel when unset.</summary>
    public TextureProjectionMode GetProjectionMode() { return Fields.TryGetValue("rdk-texture-projection-mode", out int v) ? (TextureProjectionMode)v : TextureProjectionMode.MappingChannel; }
    public bool SetMappingChannel(int value, ChangeContexts cc) { Fields.Set("rdk-texture-mapping-channel", value, cc); return true; }
    /// <summary>The mapping channel the texture reads (field "rdk-texture-mapping-channel"); 1 when unset.</summary>
    public int GetMappingChannel() { return Fields.TryGetValue("rdk-texture-mapping-channel", out int v) ? v : 1; }
    public bool SetRepeat(Geometry.Vector3d value, ChangeContexts cc) { Fields.Set("rdk-texture-repeat", value, cc); return true; }
    public bool SetRotation(Geometry.Vector3d value, ChangeContexts cc) { Fields.Set("rdk-texture-rotation", value, cc); return true; }

    /// <summary>The size in pixels of an image texture (its file's), or null.</summary>
    public virtual (int width, int height, int depth)? PixelSize2
    {
      get
      {
        var file = Filename;
        if (string.IsNullOrEmpty(file) || !System.IO.File.Exists(file)) return null;
        try { using (var image = System.Drawing.Image.FromFile(file)) return (image.Width, image.Height, 1); }
        catch (Exception) { return null; }
      }
    }

    /// <summary>An evaluator of the texture's colours: an image texture is sampled from its file (repeating, nearest pixel); other textures have none.</summary>
    /// <summary>Fills the bitmap with the texture's colours over the unit square (v upwards); false, leaving it as it is, for textures without an evaluator.</summary>
    public bool GenerateTextureSimulation(ref System.Drawing.Bitmap bitmap, TextureEvaluatorFlags ef)
    {
      if (bitmap == null) return false;
      using (var evaluator = CreateEvaluator(ef))
      {
        if (evaluator == null) return false;
        int w = bitmap.Width, h = bitmap.Height;
        for (int y = 0; y < h; y++)
          for (int x = 0; x < w; x++)
          {
            var c = evaluator.GetColor(new Geometry.Point3d((x + 0.5) / w, 1.0 - (y + 0.5) / h, 0), Geometry.Vector3d.Zero, Geometry.Vector3d.Zero);
            bitmap.SetPixel(x, y, c.AsSystemColor());
          }
      }
      return true;
    }
    public virtual TextureEvaluator CreateEvaluator(TextureEvaluatorFlags evaluatorFlags)
    {
      // A single-colour texture gives its colour everywhere.
      if (TypeId == ContentUuids.SingleColorTextureType)
        return new ColorTextureEvaluator(evaluatorFlags, Fields.TryGetValue("color-one", out Display.Color4f colour) ? colour : Display.Color4f.Black);
      var file = Filename;
      if (string.IsNullOrEmpty(file) || !System.IO.File.Exists(file)) return null;
      try { return new ImageTextureEvaluator(evaluatorFlags, new System.Drawing.Bitmap(file)); }
      catch (Exception) { return null; }
    }

    sealed class ColorTextureEvaluator : TextureEvaluator
    {
      readonly Display.Color4f m_colour;
      public ColorTextureEvaluator(TextureEvaluatorFlags flags, Display.Color4f colour) : base(flags) { m_colour = colour; }
      public override Display.Color4f GetColor(Geometry.Point3d uvw, Geometry.Vector3d duvwdx, Geometry.Vector3d duvwdy) { return m_colour; }
    }

    sealed class ImageTextureEvaluator : TextureEvaluator
    {
      System.Drawing.Bitmap m_image;
      public ImageTextureEvaluator(TextureEvaluatorFlags flags, System.Drawing.Bitmap image) : base(flags) { m_image = image; }
      public override Display.Color4f GetColor(Geometry.Point3d uvw, Geometry.Vector3d duvwdx, Geometry.Vector3d duvwdy)
      {
        if (m_image == null) return Display.Color4f.Empty;
        double u = uvw.X - Math.Floor(uvw.X), v = uvw.Y - Math.Floor(uvw.Y);
        int x = Math.Min(m_image.Width - 1, (int)(u * m_image.Width));
        int y = Math.Min(m_image.Height - 1, (int)((1.0 - v) * m_image.Height));
        return new Display.Color4f(m_image.GetPixel(x, y));
      }
      protected override void Dispose(bool disposing) { if (disposing) { m_image?.Dispose(); m_image = null; } }
    }

    public static RenderTexture NewBitmapTexture(string filename, RhinoDoc doc)
    {
      var t = new BasicRenderTexture { Name = System.IO.Path.GetFileNameWithoutExtension(filename ?? string.Empty) };
      t.Fields.Set("filename", filename ?? string.Empty);
      return t;
    }
  }
}
