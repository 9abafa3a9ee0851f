// Stand-in for the host's use of a preview scene (made at once or in the background).
namespace Rhino.Render
{
  public enum SceneServerDataUsage { Synchronous = 0, Asynchronous = 1 }
}
