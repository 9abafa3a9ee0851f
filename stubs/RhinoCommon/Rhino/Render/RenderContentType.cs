// Stand-in for the host's render content types: makes new contents of the built-in kinds.
using System;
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
      if (kind.EndsWith("TextureType", StringComparison.Ordinal) || kind.EndsWith("BumpTexture", StringComparison.Ordinal))
        return new BasicRenderTexture { m_type_id = typeId };
      return null;
    }
    public static RenderContent NewContentFromTypeId(Guid typeId) { return NewContentFromTypeId(typeId, null); }
  }
}
