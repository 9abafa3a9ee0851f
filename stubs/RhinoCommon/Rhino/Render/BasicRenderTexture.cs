// Stand-in for the host's bitmap render texture.
using System;

namespace Rhino.Render
{
  sealed class BasicRenderTexture : RenderTexture
  {
    public override Guid TypeId => new Guid("57e0ed08-1907-4529-b01b-0c4a441a0e47");
    public override string TypeName => "Bitmap Texture";
    internal override RenderContent CreateEmpty() { return new BasicRenderTexture(); }
  }
}
