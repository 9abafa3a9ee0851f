// Stand-in for the host's icon resources: every icon is a blank image of the size asked for.
namespace Rhino.Resources.Assets.Rhino.Eto
{
  public static class Icons
  {
    public static global::Eto.Drawing.Icon TryGet(string resourceId, global::Eto.Drawing.Size size)
    {
      return new global::Eto.Drawing.Icon(1f, new global::Eto.Drawing.Bitmap(size.Width, size.Height, global::Eto.Drawing.PixelFormat.Format32bppRgba));
    }

    /// <summary>The resource id the host knows by the given name (one of ResourceIds), or an empty string.</summary>
    public static string RuntimeResourceId(string name)
    {
      foreach (var field in typeof(ResourceIds).GetFields())
        if (field.IsLiteral && (string)field.GetValue(null) == name) return name;
      return string.Empty;
    }

    /// <summary>The icon for the light or dark theme (the blank images are the same for both).</summary>
    public static global::Eto.Drawing.Icon TryGet(string resourceId, global::Eto.Drawing.Size size, bool darkMode) => TryGet(resourceId, size);

    /// <summary>The icon at its own size (blank images are 32 by 32).</summary>
    public static global::Eto.Drawing.Icon TryGet(string resourceId) => TryGet(resourceId, new global::Eto.Drawing.Size(32, 32));
  }
}
