// Stand-in for the host's document table of render textures.
namespace Rhino.Render
{
  public sealed class RenderTextureTable : RenderContentTable<RenderTexture>
  {
    internal RenderTextureTable(RhinoDoc doc) : base(doc) { }
  }
}
