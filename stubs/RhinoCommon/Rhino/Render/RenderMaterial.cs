// Stand-in for the host's render material: simulated as a simple material from its fields.
using System;
using System.Drawing;
using Rhino.Display;

namespace Rhino.Render
{
  public abstract partial class RenderMaterial : RenderContent
  {
    public static Guid PlasticMaterialGuid => new Guid("b2a9c4e1-3f6d-4a8b-9c0e-1d2f3a4b5c6d");
    public static Guid PlasterMaterialGuid => new Guid("a9af31a5-4bea-4a4c-a1d5-b9b5a0b1a7f3");
    public static Guid PictureMaterialGuid => new Guid("5a8d7b9b-cdc9-49de-8c16-2ef64fb097ab");
    public static Guid PaintMaterialGuid => new Guid("6c203b60-1e8e-4b9a-b3f1-9ae8e1e9c0a3");
    public static Guid MetalMaterialGuid => new Guid("da10c0a6-4a77-4c5b-a5f5-a5a4e0f1b3c2");
    public static Guid GlassMaterialGuid => new Guid("d1c0a7e3-3f5b-4f4e-8d9c-7b2a6e5f4c3d");
    public static Guid GemMaterialGuid => new Guid("e2d1b8f4-4a6c-4e5f-9eab-8c3b7f6a5d4e");

    protected RenderMaterial() { }
    internal override string Kind => "material";

    /// <summary>Fills the simple material from the fields "diffuse" (or the base colour), "transparency", "shine", "reflectivity", "ior",
    /// "emission", "specular", "transparency-color" and "reflectivity-color".</summary>
    public virtual void SimulateMaterial(ref DocObjects.Material simulation, RenderTexture.TextureGeneration tg)
    {
      if (simulation == null) simulation = new DocObjects.Material();
      simulation.Name = Name;
      if (Fields.TryGetValue("diffuse", out Color4f diffuse)) simulation.DiffuseColor = diffuse.AsSystemColor();
      else if (Fields.TryGetValue(ParameterNames.PhysicallyBased.BaseColor, out Color4f baseColor)) simulation.DiffuseColor = baseColor.AsSystemColor();
      if (Fields.TryGetValue("emission", out Color4f emission)) simulation.EmissionColor = emission.AsSystemColor();
      if (Fields.TryGetValue("specular", out Color4f specular)) simulation.SpecularColor = specular.AsSystemColor();
      if (Fields.TryGetValue("transparency-color", out Color4f tcolor)) simulation.TransparentColor = tcolor.AsSystemColor();
      if (Fields.TryGetValue("reflectivity-color", out Color4f rcolor)) simulation.ReflectionColor = rcolor.AsSystemColor();
      if (Fields.TryGetValue("transparency", out double transparency)) simulation.Transparency = transparency;
      if (Fields.TryGetValue("shine", out double shine)) simulation.Shine = shine * DocObjects.Material.MaxShine;
      if (Fields.TryGetValue("reflectivity", out double reflectivity)) simulation.Reflectivity = reflectivity;
      if (Fields.TryGetValue("ior", out double ior)) simulation.IndexOfRefraction = ior;
      // The texture-generation argument is ignored here and no textures are put on the simulation,
      // unlike RhinoCommon, which also simulates the material's textures.
      simulation.RenderMaterialInstanceId = Id;
    }
    /// <summary>A preview scene for the material, set up from the request's appearance.</summary>
    public PreviewSceneServer NewPreviewSceneServer(SceneServerData ssd) { return new PreviewSceneServer(ssd); }
    public DocObjects.Material SimulateMaterial(bool isForDataOnly)
    {
      var m = new DocObjects.Material();
      SimulateMaterial(ref m, isForDataOnly ? RenderTexture.TextureGeneration.Disallow : RenderTexture.TextureGeneration.Allow);
      return m;
    }
    public DocObjects.Material ToMaterial(RenderTexture.TextureGeneration tg)
    {
      var m = new DocObjects.Material();
      SimulateMaterial(ref m, tg);
      return m;
    }

    /// <summary>A basic (plastic) material whose fields come from the simple material.</summary>
    public static RenderMaterial CreateBasicMaterial(DocObjects.Material material) { return CreateBasicMaterial(material, null); }
    /// <summary>Adds the material saved in the file (as SaveToFile writes it) to the document and gives it to the layers
    /// (through a document material that shows it); false when the file is not read or a layer is not in the document.</summary>
    public static bool ImportMaterialAndAssignToLayers(RhinoDoc doc, string file, System.Collections.Generic.IEnumerable<int> layerIndices)
    {
      if (doc == null || layerIndices == null) return false;
      var material = LoadFromFile(file) as RenderMaterial;
      if (material == null || !doc.RenderMaterials.Add(material)) return false;
      int index = doc.Materials.Add(new DocObjects.Material { Name = material.Name, RenderMaterialInstanceId = material.Id });
      bool ok = true;
      foreach (int i in layerIndices)
      {
        var layer = doc.Layers.FindIndex(i);
        if (layer == null || layer.IsDeleted) { ok = false; continue; }
        layer.RenderMaterialIndex = index;
      }
      return ok;
    }
    public static RenderMaterial CreateBasicMaterial(DocObjects.Material material, RhinoDoc doc)
    {
      var m = new BasicRenderMaterial();
      if (material != null)
      {
        m.Name = material.Name ?? string.Empty;
        m.Fields.Set("diffuse", new Color4f(material.DiffuseColor));
        m.Fields.Set("emission", new Color4f(material.EmissionColor));
        m.Fields.Set("specular", new Color4f(material.SpecularColor));
        m.Fields.Set("transparency-color", new Color4f(material.TransparentColor));
        m.Fields.Set("reflectivity-color", new Color4f(material.ReflectionColor));
        m.Fields.Set("transparency", material.Transparency);
        m.Fields.Set("shine", material.Shine / DocObjects.Material.MaxShine);
        m.Fields.Set("reflectivity", material.Reflectivity);
        m.Fields.Set("ior", material.IndexOfRefraction);
      }
      return m;
    }
    public static RenderMaterial FromMaterial(DocObjects.Material material, RhinoDoc doc)
    {
      if (material == null) return null;
      if (doc != null && material.RenderMaterialInstanceId != Guid.Empty && FromId(doc, material.RenderMaterialInstanceId) is RenderMaterial existing) return existing;
      return CreateBasicMaterial(material, doc);
    }
  }

}
