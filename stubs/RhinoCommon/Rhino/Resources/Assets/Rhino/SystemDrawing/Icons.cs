// Stand-in for the host's icon resources (System.Drawing): every icon is a blank placeholder of the size asked for.
namespace Rhino.Resources.Assets.Rhino.SystemDrawing
{
  public static class Icons
  {
    public static System.Drawing.Icon TryGet(string resourceId) { return TryGet(resourceId, new System.Drawing.Size(32, 32)); }
    public static System.Drawing.Icon TryGet(string resourceId, System.Drawing.Size size)
    {
      using (var bitmap = new System.Drawing.Bitmap(System.Math.Max(1, size.Width), System.Math.Max(1, size.Height)))
        return System.Drawing.Icon.FromHandle(bitmap.GetHicon());
    }
  }
}
