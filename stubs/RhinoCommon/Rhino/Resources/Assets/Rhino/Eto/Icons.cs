// Stand-in for the host's icon resources: every icon is a blank image of the size asked for.
namespace Rhino.Resources.Assets.Rhino.Eto
{
  public static class Icons
  {
    public static global::Eto.Drawing.Icon TryGet(string resourceId, global::Eto.Drawing.Size size)
    {
      return new global::Eto.Drawing.Icon(1f, new global::Eto.Drawing.Bitmap(size.Width, size.Height, global::Eto.Drawing.PixelFormat.Format32bppRgba));
    }

    /// <summary>The icon at its own size (blank images are 32 by 32).</summary>
    public static global::Eto.Drawing.Icon TryGet(string resourceId) => TryGet(resourceId, new global::Eto.Drawing.Size(32, 32));
  }
}
