// Stand-in for the host's icon and image loading: resources the assembly does not hold give a
// blank placeholder of the size asked for.
using System.Drawing;
using System.Reflection;

namespace Rhino.UI
{
  public static class DrawingUtilities
  {
    public static Icon IconFromResource(string resourceName, Assembly assembly) { return IconFromResource(resourceName, new Size(32, 32), assembly); }
    public static Icon IconFromResource(string resourceName, Size size, Assembly assembly)
    {
      var stream = assembly?.GetManifestResourceStream(resourceName);
      if (stream != null) { try { return new Icon(stream, size); } catch (System.ArgumentException) { } }
      using (var bitmap = new Bitmap(System.Math.Max(1, size.Width), System.Math.Max(1, size.Height)))
        return Icon.FromHandle(bitmap.GetHicon());
    }
    public static Image ImageFromResource(string resourceName, Assembly assembly)
    {
      var stream = assembly?.GetManifestResourceStream(resourceName);
      if (stream != null) { try { return Image.FromStream(stream); } catch (System.ArgumentException) { } }
      return new Bitmap(16, 16);
    }
    /// <summary>The host's SVG renderer is not to be had: the icon is a blank bitmap of the size asked for.</summary>
    public static Bitmap BitmapFromSvg(string svg, int width, int height) { return new Bitmap(System.Math.Max(1, width), System.Math.Max(1, height)); }
  }
}
