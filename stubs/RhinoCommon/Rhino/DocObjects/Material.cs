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
    /// <summary>The render material this material stands for in its document, or null.</summary>
    public Render.RenderMaterial RenderMaterial => Document == null || RenderMaterialInstanceId == Guid.Empty ? null : Render.RenderContent.FromId(Document, RenderMaterialInstanceId) as Render.RenderMaterial;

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
    }
    public Material Duplicate() { var m = new Material(); m.CopyFrom(this); m.CopyUserStringsFrom(this); return m; }
    internal override string CrcContent()
    {
      return string.Join("|", Name, DiffuseColor.ToArgb(), AmbientColor.ToArgb(), EmissionColor.ToArgb(), SpecularColor.ToArgb(), ReflectionColor.ToArgb(),
        TransparentColor.ToArgb(), Shine, Transparency, Reflectivity, IndexOfRefraction, RenderMaterialInstanceId);
    }
  }
}
