// Stand-in for the host's render dithering settings, kept with the render settings.
namespace Rhino.Render
{
  public class Dithering
  {
    public enum Methods { SimpleNoise = 0, FloydSteinberg = 1 }
    public bool Enabled { get; set; }
    public Methods Method { get; set; } = Methods.FloydSteinberg;
  }
}
