// Stand-in for the host's kinds of factory render content that can be restored.
namespace Rhino.ContentManager
{
  public enum ContentManagerType
  {
    RenderMaterial,
    RenderEnvironment,
    RenderTexture,
  }
}
