// Stand-in for the host's render content types: makes new contents of the built-in kinds.
using System;
using System.Collections.Generic;
using System.Linq;

namespace Rhino.Render
{
  public class RenderContentType
  {
    /// <summary>A new content of the kind (material, environment or texture); null for unknown kinds.
    /// The built-in kinds are the ids of <see cref="ContentUuids"/>, told apart by their names.</summary>
    public static RenderContent NewContentFromTypeId(Guid typeId, RhinoDoc doc)
    {
      if (typeId == RenderMaterial.PlasticMaterialGuid)
        return new BasicRenderMaterial { m_type_id = typeId };
      if (typeId == ContentUuids.BasicEnvironmentType) return new BasicRenderEnvironment { m_type_id = typeId };
      var kind = typeof(ContentUuids).GetProperties().FirstOrDefault(p => p.PropertyType == typeof(Guid) && (Guid)p.GetValue(null) == typeId)?.Name ?? "";
      if (kind.EndsWith("MaterialType", StringComparison.Ordinal))
        return new BasicRenderMaterial { m_type_id = typeId };
      if (!kind.EndsWith("TextureType", StringComparison.Ordinal) && !kind.EndsWith("BumpTexture", StringComparison.Ordinal))
        return null;
      var texture = new BasicRenderTexture { m_type_id = typeId };
      if (s_fields.TryGetValue(kind, out var fields))
        for (int i = 0; i < fields.Length; i += 2) texture.Fields.SetFromXml((string)fields[i], fields[i + 1]);
      return texture;
    }

    /// <summary>The fields a new texture of these kinds starts with (name, value; the value's type is the field's).</summary>
    static readonly Dictionary<string, object[]> s_fields = new Dictionary<string, object[]>
    {
      ["MaskTextureType"] = new object[] { "mask-type", "luminance" },
      ["HDRTextureType"] = new object[] { "input-projection", "equirect", "output-projection", "equirect" },
      ["TileTextureType"] = new object[] { "width-x", 0.1, "width-y", 0.1, "width-z", 0.1, "phase-x", 0.0, "phase-y", 0.0, "phase-z", 0.0 },
      ["WavesTextureType"] = new object[] { "wave-width-tex-on", false, "wave-width", 0.5 },
      ["PhysicalSkyTextureType"] = new object[] { "use-document-sun", true, "latlong", new Geometry.Vector2d(0, 0), "date", new DateTime(2000, 1, 1, 12, 0, 0, DateTimeKind.Utc),
        "show-sun", true, "sun-size", 1f, "sun-brightness", 1f, "atmospheric-density", 1f, "light-scattering", 1f, "particle-scattering", 1f, "exposure", 1f },
    };
    public static RenderContent NewContentFromTypeId(Guid typeId) { return NewContentFromTypeId(typeId, null); }
  }
}
