// Stand-in for the CAD host's native interop: the icon theme cache. The stand-in's icon pictures are blank and no
// theme is applied to them, so no themed pictures are kept to drop.
internal static partial class UnsafeNativeMethods
{
  /// <summary>Drops the icons drawn with the current theme, so the next ones read the theme anew.</summary>
  internal static void InvalidateCurrentThemeCache() { }
}
