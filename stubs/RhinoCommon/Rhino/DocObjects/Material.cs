// Stand-in for the host's simple (non-render) material: colours and scalar settings.
using System;
using System.Drawing;

namespace Rhino.DocObjects
{
  [Serializable]
  public class Material : ModelComponent
  {
    public Material() { Default(); }

    public override ModelComponentType ComponentType => ModelComponentType.Material;
    public const double MaxShine = 255.0;

    public Color DiffuseColor { get; set; }
    public Color AmbientColor { get; set; }
    public Color EmissionColor { get; set; }
    public Color SpecularColor { get; set; }
    public Color ReflectionColor { get; set; }
    public Color TransparentColor { get; set; }
    public double Shine { get; set; }
    public double Transparency { get; set; }
    public double Reflectivity { get; set; }
    public double IndexOfRefraction { get; set; }
    public double FresnelIndexOfRefraction { get; set; }
    public double ReflectionGlossiness { get; set; }
    public double RefractionGlossiness { get; set; }
    public bool FresnelReflections { get; set; }
    public bool DisableLighting { get; set; }
    public bool AlphaTransparency { get; set; }
    public Guid RenderPlugInId { get; set; }
    public Guid RenderMaterialInstanceId { get; set; }
    public bool IsDefaultMaterial => Index < 0;
    /// <summary>Number of live objects and layers of its document that use this material.</summary>
    public int UseCount => Document == null || Index < 0 ? 0 : System.Linq.Enumerable.Count(Document.Objects, o => !o.IsDeleted && o.Attributes.MaterialIndex == Index) + System.Linq.Enumerable.Count(Document.Layers, l => !l.IsDeleted && l.RenderMaterialIndex == Index);
    /// <summary>The render material this material stands for in its document, or null.</summary>
    public Render.RenderMaterial RenderMaterial => Document == null || RenderMaterialInstanceId == Guid.Empty ? null : Render.RenderContent.FromId(Document, RenderMaterialInstanceId) as Render.RenderMaterial;

    readonly System.Collections.Generic.Dictionary<TextureType, Texture> m_textures = new System.Collections.Generic.Dictionary<TextureType, Texture>();
    Texture GetTex(TextureType t) { m_textures.TryGetValue(t, out var x); return x?.Duplicate(); }
    bool SetTex(TextureType t, Texture texture) { if (texture == null) return m_textures.Remove(t); var c = texture.Duplicate(); c.TextureType = t; m_textures[t] = c; return true; }
    bool SetTex(TextureType t, string filename) { return SetTex(t, new Texture { FileName = filename }); }
    public Texture GetTexture(TextureType which) { return GetTex(which); }
    public bool SetTexture(Texture texture, TextureType which) { return SetTex(which, texture); }
    public Texture[] GetTextures() { return System.Linq.Enumerable.ToArray(System.Linq.Enumerable.Select(m_textures.Values, x => x.Duplicate())); }
    public Texture GetBitmapTexture() { return GetTex(TextureType.Bitmap); }
    public Texture GetBitmapTexture(bool enabledOnly) { var t = GetTex(TextureType.Bitmap); return t != null && (!enabledOnly || t.Enabled) ? t : null; }
    public bool SetBitmapTexture(Texture texture) { return SetTex(TextureType.Bitmap, texture); }
    public bool SetBitmapTexture(string filename) { return SetTex(TextureType.Bitmap, filename); }
    public Texture GetBumpTexture() { return GetTex(TextureType.Bump); }
    public bool SetBumpTexture(Texture texture) { return SetTex(TextureType.Bump, texture); }
    public bool SetBumpTexture(string filename) { return SetTex(TextureType.Bump, filename); }
    public Texture GetEnvironmentTexture() { return GetTex(TextureType.Emap); }
    public bool SetEnvironmentTexture(Texture texture) { return SetTex(TextureType.Emap, texture); }
    public bool SetEnvironmentTexture(string filename) { return SetTex(TextureType.Emap, filename); }
    public Texture GetTransparencyTexture() { return GetTex(TextureType.Transparency); }
    public bool SetTransparencyTexture(Texture texture) { return SetTex(TextureType.Transparency, texture); }
    public bool SetTransparencyTexture(string filename) { return SetTex(TextureType.Transparency, filename); }

    /// <summary>
    /// This stub's Default resets only the colours and numbers set below. The lighting and alpha
    /// flags, render ids, name, textures and channels keep their values, whereas Rhino's Default
    /// returns the whole material to its default state.
    /// </summary>
    public void Default()
    {
      DiffuseColor = Color.FromArgb(255, 128, 128, 128);
      AmbientColor = Color.Black; EmissionColor = Color.Black;
      SpecularColor = Color.White; ReflectionColor = Color.White; TransparentColor = Color.White;
      Shine = 0; Transparency = 0; Reflectivity = 0; IndexOfRefraction = 1.0; FresnelIndexOfRefraction = 1.56;
      ReflectionGlossiness = 0; RefractionGlossiness = 0; FresnelReflections = false;
    }
    public static Material DefaultMaterial => new Material { Name = "Default" };

    public void CopyFrom(Material other)
    {
      DiffuseColor = other.DiffuseColor; AmbientColor = other.AmbientColor; EmissionColor = other.EmissionColor;
      SpecularColor = other.SpecularColor; ReflectionColor = other.ReflectionColor; TransparentColor = other.TransparentColor;
      Shine = other.Shine; Transparency = other.Transparency; Reflectivity = other.Reflectivity; IndexOfRefraction = other.IndexOfRefraction;
      FresnelIndexOfRefraction = other.FresnelIndexOfRefraction; ReflectionGlossiness = other.ReflectionGlossiness;
      RefractionGlossiness = other.RefractionGlossiness; FresnelReflections = other.FresnelReflections; DisableLighting = other.DisableLighting;
      AlphaTransparency = other.AlphaTransparency; RenderPlugInId = other.RenderPlugInId; RenderMaterialInstanceId = other.RenderMaterialInstanceId;
      Name = other.Name;
      m_textures.Clear();
      foreach (var kv in other.m_textures) m_textures[kv.Key] = kv.Value.Duplicate();
      m_material_channels.Clear();
      m_material_channels.AddRange(other.m_material_channels);
    }
    public Material Duplicate() { var m = new Material(); m.CopyFrom(this); m.CopyUserStringsFrom(this); return m; }

    readonly System.Collections.Generic.List<Guid> m_material_channels = new System.Collections.Generic.List<Guid>();
    /// <summary>The channel (from 1) that holds the material id; a new channel when the id has none and adding is
    /// asked for, else 0.</summary>
    public int MaterialChannelIndexFromId(Guid materialId, bool addIdIfNotPresent)
    {
      int i = m_material_channels.IndexOf(materialId);
      if (i < 0 && addIdIfNotPresent && materialId != Guid.Empty) { m_material_channels.Add(materialId); i = m_material_channels.Count - 1; }
      return i + 1;
    }
    /// <summary>The material id of the channel (from 1); empty for a channel not set.</summary>
    public Guid MaterialChannelIdFromIndex(int materialChannelIndex)
    {
      return materialChannelIndex >= 1 && materialChannelIndex <= m_material_channels.Count ? m_material_channels[materialChannelIndex - 1] : Guid.Empty;
    }
    /// <summary>
    /// DataCRC here hashes only this text, so changing glossiness, Fresnel settings, the lighting
    /// and alpha flags, textures or channels leaves the CRC unchanged. Rhino's DataCRC hashes the
    /// material's own data, so its values differ from this stub's.
    /// </summary>
    internal override string CrcContent()
    {
      return string.Join("|", Name, DiffuseColor.ToArgb(), AmbientColor.ToArgb(), EmissionColor.ToArgb(), SpecularColor.ToArgb(), ReflectionColor.ToArgb(),
        TransparentColor.ToArgb(), Shine, Transparency, Reflectivity, IndexOfRefraction, RenderMaterialInstanceId);
    }
  }
}
