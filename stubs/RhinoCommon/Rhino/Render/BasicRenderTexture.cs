// Stand-in for the host's bitmap render texture.
using System;

namespace Rhino.Render
{
  /// <summary>
  /// An empty copy keeps the source's type id.
  /// </summary>
  sealed class BasicRenderTexture : RenderTexture
  {
    internal Guid m_type_id = ContentUuids.BitmapTextureType;
    public override Guid TypeId => m_type_id;
    public override string TypeName => "Bitmap Texture";
    internal override RenderContent CreateEmpty() { return new BasicRenderTexture { m_type_id = m_type_id }; }
  }
}
