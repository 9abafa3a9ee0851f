using System.Drawing;

namespace IOComponents
{
  /// <summary>
  /// User interface helpers shared by the components.
  /// </summary>
  static class UIUtility
  {
    /// <summary>
    /// The icon held as the SVG resource <paramref name="name"/>, at the size of component icons.
    /// </summary>
    public static Bitmap LoadSVG(string name) => BitmapExtension.LoadSVG(name);
  }
}
