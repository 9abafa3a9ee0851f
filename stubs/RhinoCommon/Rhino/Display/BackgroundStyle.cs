// Stand-in for the host's kinds of viewport and render background.
namespace Rhino.Display
{
  public enum BackgroundStyle { SolidColor = 0, WallpaperImage = 1, Gradient = 2, Environment = 3 }
}
