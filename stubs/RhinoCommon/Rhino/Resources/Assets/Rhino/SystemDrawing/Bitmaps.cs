// Stand-in for the host's bitmap resources (System.Drawing): every bitmap is a blank image of the size asked for.
namespace Rhino.Resources.Assets.Rhino.SystemDrawing
{
  public static class Bitmaps
  {
    public static System.Drawing.Image TryGet(string resourceId, System.Drawing.Size size)
    {
      return new System.Drawing.Bitmap(System.Math.Max(1, size.Width), System.Math.Max(1, size.Height));
    }
  }
}
