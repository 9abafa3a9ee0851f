// Stand-in for the host's request for a preview scene: the appearance and how it is used.
namespace Rhino.Render
{
  public class SceneServerData
  {
    public SceneServerData(PreviewAppearance appearance, SceneServerDataUsage usage) { Appearance = appearance; Usage = usage; }
    public SceneServerData(PreviewAppearance appearance) : this(appearance, SceneServerDataUsage.Synchronous) { }
    public PreviewAppearance Appearance { get; }
    public SceneServerDataUsage Usage { get; }
  }
}
