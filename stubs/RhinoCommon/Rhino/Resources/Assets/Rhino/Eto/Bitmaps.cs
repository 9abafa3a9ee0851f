// Stand-in for the host's bitmap resources (Eto): every bitmap is a blank image of the size asked for.
namespace Rhino.Resources.Assets.Rhino.Eto
{
  public static class Bitmaps
  {
    public static global::Eto.Drawing.Bitmap TryGet(string resourceId) { return TryGet(resourceId, new global::Eto.Drawing.Size(64, 16)); }
    public static global::Eto.Drawing.Bitmap TryGet(string resourceId, global::Eto.Drawing.Size size)
    {
      return new global::Eto.Drawing.Bitmap(System.Math.Max(1, size.Width), System.Math.Max(1, size.Height), global::Eto.Drawing.PixelFormat.Format32bppRgba);
    }
  }
}
