// Stand-in for the host's display (shading) material: colours, shine and transparency.
using System;
using System.Drawing;

namespace Rhino.Display
{
  /// <summary>
  /// Stores colours, shine and textures in memory only, and draws nothing. Each constructor that
  /// takes front values copies them to the back values too.
  /// </summary>
  public class DisplayMaterial : IDisposable
  {
    public DisplayMaterial() : this(Color.FromArgb(255, 128, 128, 128), 0.0) { }
    public DisplayMaterial(DisplayMaterial other)
    {
      Diffuse = other.Diffuse; Specular = other.Specular; Ambient = other.Ambient; Emission = other.Emission;
      Shine = other.Shine; Transparency = other.Transparency; IsTwoSided = other.IsTwoSided;
      BackDiffuse = other.BackDiffuse; BackSpecular = other.BackSpecular; BackAmbient = other.BackAmbient; BackEmission = other.BackEmission;
      BackShine = other.BackShine; BackTransparency = other.BackTransparency;
    }
    public DisplayMaterial(DocObjects.Material material)
      : this(material?.DiffuseColor ?? Color.Gray, material?.SpecularColor ?? Color.White, material?.AmbientColor ?? Color.Black, material?.EmissionColor ?? Color.Black,
             (material?.Shine ?? 0) / DocObjects.Material.MaxShine, material?.Transparency ?? 0) { }
    public DisplayMaterial(Color diffuse) : this(diffuse, 0.0) { }
    public DisplayMaterial(Color diffuse, double transparency) : this(diffuse, Color.White, Color.Black, Color.Black, 0.0, transparency) { }
    public DisplayMaterial(Color diffuse, Color specular, Color ambient, Color emission, double shine, double transparency)
    {
      Diffuse = BackDiffuse = diffuse; Specular = BackSpecular = specular; Ambient = BackAmbient = ambient; Emission = BackEmission = emission;
      Shine = BackShine = shine; Transparency = BackTransparency = transparency;
    }

    public Color Diffuse { get; set; }
    public Color Specular { get; set; }
    public Color Ambient { get; set; }
    public Color Emission { get; set; }
    /// <summary>Shine from 0 to 1.</summary>
    public double Shine { get; set; }
    public double Transparency { get; set; }
    public Color BackDiffuse { get; set; }
    public Color BackSpecular { get; set; }
    public Color BackAmbient { get; set; }
    public Color BackEmission { get; set; }
    public double BackShine { get; set; }
    public double BackTransparency { get; set; }
    public bool IsTwoSided { get; set; }
    readonly System.Collections.Generic.Dictionary<DocObjects.TextureType, DocObjects.Texture> m_textures = new System.Collections.Generic.Dictionary<DocObjects.TextureType, DocObjects.Texture>();
    DocObjects.Texture Get(DocObjects.TextureType t) { m_textures.TryGetValue(t, out var x); return x; }
    /// <summary>
    /// The front argument is ignored in this stub: front and back share one texture of each kind.
    /// This is unlike the host, which keeps separate front and back textures.
    /// </summary>
    public DocObjects.Texture GetBitmapTexture(bool front) { return Get(DocObjects.TextureType.Bitmap); }
    public bool SetBitmapTexture(DocObjects.Texture texture, bool front) { m_textures[DocObjects.TextureType.Bitmap] = texture; return texture != null; }
    /// <summary>Draws with the bitmap kept in the texture cache under the name (the bitmap is put there when the name is not yet kept).</summary>
    public bool SetBitmapTexture(string textureCacheName, Bitmap bitmap, bool front)
    {
      if (string.IsNullOrEmpty(textureCacheName)) return false;
      if (!TextureCache.Contains(textureCacheName) && !TextureCache.Set(textureCacheName, bitmap)) return false;
      return SetBitmapTexture(new DocObjects.Texture { FileName = textureCacheName }, front);
    }
    public DocObjects.Texture GetBumpTexture(bool front) { return Get(DocObjects.TextureType.Bump); }
    public bool SetBumpTexture(DocObjects.Texture texture, bool front) { m_textures[DocObjects.TextureType.Bump] = texture; return texture != null; }
    public DocObjects.Texture GetEnvironmentTexture(bool front) { return Get(DocObjects.TextureType.Emap); }
    public bool SetEnvironmentTexture(DocObjects.Texture texture, bool front) { m_textures[DocObjects.TextureType.Emap] = texture; return texture != null; }
    public DocObjects.Texture GetTransparencyTexture(bool front) { return Get(DocObjects.TextureType.Transparency); }
    public bool SetTransparencyTexture(DocObjects.Texture texture, bool front) { m_textures[DocObjects.TextureType.Transparency] = texture; return texture != null; }
    public void Dispose() { }
  }
}
