// Stand-in for the host's simulation of a texture as a plain bitmap texture: the file it is drawn from.
namespace Rhino.Render
{
  public class SimulatedTexture : System.IDisposable
  {
    public SimulatedTexture() { }
    internal SimulatedTexture(string filename) { Filename = filename; }
    /// <summary>The bitmap file of the simulation (for an image texture, its own file).</summary>
    public string Filename { get; set; }
    public void Dispose() { }
  }
}
