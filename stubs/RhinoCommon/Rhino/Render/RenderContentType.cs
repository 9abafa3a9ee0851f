// Stand-in for the host's render content types: makes new contents of the built-in kinds.
using System;

namespace Rhino.Render
{
  public class RenderContentType
  {
    /// <summary>A new content of the kind (material, environment or texture); null for unknown kinds.</summary>
    public static RenderContent NewContentFromTypeId(Guid typeId, RhinoDoc doc)
    {
      if (typeId == ContentUuids.BasicMaterialType || typeId == ContentUuids.PhysicallyBasedMaterialType || typeId == RenderMaterial.PlasticMaterialGuid)
        return new BasicRenderMaterial { m_type_id = typeId };
      if (typeId == ContentUuids.BasicEnvironmentType) return new BasicRenderEnvironment { m_type_id = typeId };
      if (typeId == ContentUuids.BitmapTextureType || typeId == ContentUuids.SimpleBitmapTextureType || typeId == ContentUuids.HDRTextureType
          || typeId == ContentUuids.SingleColorTextureType || typeId == ContentUuids.GridTextureType || typeId == ContentUuids.PhysicalSkyTextureType)
        return new BasicRenderTexture { m_type_id = typeId };
      return null;
    }
    public static RenderContent NewContentFromTypeId(Guid typeId) { return NewContentFromTypeId(typeId, null); }
  }
}
