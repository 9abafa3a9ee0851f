// Stand-in for the host's render texture: fields and children; image, single-colour and two-colour procedural
// textures give their colours through an evaluator.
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
    /// <summary>An evaluator of the texture's colours: a single-colour texture gives its colour, the checker, addition,
    /// multiplication and blend textures mix their two colour slots, an image texture is sampled from its file
    /// (repeating, nearest pixel); other textures have none.</summary>
    public virtual TextureEvaluator CreateEvaluator(TextureEvaluatorFlags evaluatorFlags)
    {
      // A single-colour texture gives its colour everywhere.
      if (TypeId == ContentUuids.SingleColorTextureType)
        return new ColorTextureEvaluator(evaluatorFlags, Fields.TryGetValue("color-one", out Display.Color4f colour) ? colour : Display.Color4f.Black);
      if (Array.IndexOf(new[] { ContentUuids.Texture2DCheckerTextureType, ContentUuids.Texture3DCheckerTextureType, ContentUuids.AddTextureType, ContentUuids.MultiplyTextureType, ContentUuids.BlendTextureType }, TypeId) >= 0)
        return new TwoColourTextureEvaluator(evaluatorFlags, this);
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

    /// <summary>
    /// The colours of the slots "color-one" and "color-two" (swapped by "swap-colors"; black and white when unset; a
    /// child texture in a slot that is on is mixed over the slot's colour by the slot's amount) mixed as the kind
    /// mixes them: the checker takes the first where the cells (two a unit) along u, v (and w for the 3D checker) add
    /// up even, the second where odd; addition adds them, multiplication multiplies them; the blend goes from the
    /// first to the second by "blend-factor" (0.5 when unset), or by the luminance of its "blend-texture" child where
    /// "texture-on" is set.
    /// </summary>
    sealed class TwoColourTextureEvaluator : TextureEvaluator
    {
      readonly Guid m_type;
      readonly double m_factor;
      readonly TextureEvaluator m_factor_texture;
      readonly (Display.Color4f colour, TextureEvaluator child, float amount)[] m_slots;
      public TwoColourTextureEvaluator(TextureEvaluatorFlags flags, RenderTexture texture) : base(flags)
      {
        m_type = texture.TypeId;
        m_factor = texture.Fields.TryGetValue("blend-factor", out double factor) ? factor : 0.5;
        if (texture.Fields.TryGetValue("texture-on", out bool on) && on) m_factor_texture = (texture.FindChild("blend-texture") as RenderTexture)?.CreateEvaluator(flags);
        (Display.Color4f, TextureEvaluator, float) Slot(string name, Display.Color4f unset) =>
          (texture.Fields.TryGetValue(name, out Display.Color4f c) ? c : unset, texture.ChildSlotOn(name) ? (texture.FindChild(name) as RenderTexture)?.CreateEvaluator(flags) : null, (float)(texture.ChildSlotAmount(name) / 100.0));
        m_slots = new[] { Slot("color-one", Display.Color4f.Black), Slot("color-two", Display.Color4f.White) };
        if (texture.Fields.TryGetValue("swap-colors", out bool swap) && swap) Array.Reverse(m_slots);
      }
      Display.Color4f Colour(int slot, Geometry.Point3d uvw, Geometry.Vector3d dx, Geometry.Vector3d dy)
      {
        var (colour, child, amount) = m_slots[slot];
        return child == null ? colour : colour.BlendTo(amount, child.GetColor(uvw, dx, dy));
      }
      public override Display.Color4f GetColor(Geometry.Point3d uvw, Geometry.Vector3d duvwdx, Geometry.Vector3d duvwdy)
      {
        Display.Color4f a = Colour(0, uvw, duvwdx, duvwdy), b = Colour(1, uvw, duvwdx, duvwdy);
        if (m_type == ContentUuids.AddTextureType) return new Display.Color4f(a.R + b.R, a.G + b.G, a.B + b.B, Math.Min(1f, a.A + b.A));
        if (m_type == ContentUuids.MultiplyTextureType) return new Display.Color4f(a.R * b.R, a.G * b.G, a.B * b.B, a.A * b.A);
        if (m_type == ContentUuids.BlendTextureType) return a.BlendTo(m_factor_texture != null ? m_factor_texture.GetColor(uvw, duvwdx, duvwdy).L : (float)m_factor, b);
        double cells = Math.Floor(2 * uvw.X) + Math.Floor(2 * uvw.Y) + (m_type == ContentUuids.Texture3DCheckerTextureType ? Math.Floor(2 * uvw.Z) : 0);
        return cells % 2 == 0 ? a : b;
      }
      protected override void Dispose(bool disposing) { if (disposing) { m_factor_texture?.Dispose(); foreach (var s in m_slots) s.child?.Dispose(); } }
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
