using System;
using System.Collections.Generic;
using System.IO;
using Eto.Drawing;
using Color = Eto.Drawing.Color;
using Image = Eto.Drawing.Image;
using Appearance = Rhino.Runtime.Code.Display.Appearance;
using Rhino.Runtime.Code.Editing;
using Rhino.Runtime.Code.Languages;
using RhinoCodePlatform.Themes;

namespace RhinoCodeEditor.Themes;

/// <summary>
/// One look of the editor: its colours, the theme of the code editor control, and its icons.
/// Icons are SVG resources of this assembly ("RhinoCodeEditor.Editor.Icons.{id}.svg") drawn at the
/// size asked for; an icon that cannot be drawn is a blank placeholder of that size.
/// </summary>
public sealed class Theme
{
  /// <summary>
  /// The space between the parts of a layout, in pixels.
  /// </summary>
  public const int LayoutSpacing = 4;

  readonly Dictionary<(string, IconStyle, IconSize), Image> _icons = new Dictionary<(string, IconStyle, IconSize), Image>();

  public string Name { get; }
  public Appearance Appearance { get; }
  public Ed.Eto.BuiltInTheme CodeTheme { get; }

  public Color BackgroundColor { get; }
  public Color PanelColor { get; }
  public Color ActiveTextColor { get; }
  public Color InactiveTextColor { get; }
  public Color ErrorColor { get; }

  public Theme(string name, Appearance appearance, Ed.Eto.BuiltInTheme codeTheme,
    Color background, Color panel, Color activeText, Color inactiveText, Color error)
  {
    Name = name;
    Appearance = appearance;
    CodeTheme = codeTheme;
    BackgroundColor = background;
    PanelColor = panel;
    ActiveTextColor = activeText;
    InactiveTextColor = inactiveText;
    ErrorColor = error;
  }

  /// <summary>
  /// The theme of the code editor's text for this look.
  /// </summary>
  public EditorTheme EditorTheme => new EditorTheme
  {
    Appearance = Appearance,
    ErrorMessage = ToColor(ErrorColor),
    ErrorMarker = ToColor(ErrorColor),
  };

  static Rhino.Runtime.Code.Display.Color ToColor(Color color) => new Rhino.Runtime.Code.Display.Color((byte)color.Rb, (byte)color.Gb, (byte)color.Bb, (byte)color.Ab);

  public bool TryGetIcon(string iconId, out Image icon, IconStyle style = IconStyle.Default, IconSize size = IconSize.Default)
  {
    icon = null;
    if (string.IsNullOrEmpty(iconId))
      return false;

    lock (_icons)
    {
      if (!_icons.TryGetValue((iconId, style, size), out icon))
      {
        var pixels = (int)size;
        var assembly = typeof(Theme).Assembly;
        if (SVGIcons.TryGetIconFromResource($"RhinoCodeEditor.Editor.Icons.{iconId}.svg", pixels, pixels, assembly, out var svgIcon))
          icon = svgIcon;
        else
          icon = new Bitmap(pixels, pixels, PixelFormat.Format32bppRgba);
        _icons[(iconId, style, size)] = icon;
      }
    }
    return true;
  }

  /// <summary>
  /// The icon of a file, by its extension ("files.cs"); the icon of any file when it has none.
  /// </summary>
  public bool TryGetIcon(Uri uri, out Image icon, IconStyle style = IconStyle.Default, IconSize size = IconSize.Default)
  {
    icon = null;
    if (uri is null)
      return false;
    var extension = Path.GetExtension(uri.IsAbsoluteUri ? uri.LocalPath : uri.OriginalString).TrimStart('.').ToLowerInvariant();
    return TryGetIcon(string.IsNullOrEmpty(extension) ? "files.any" : $"files.{extension}", out icon, style, size);
  }

  /// <summary>
  /// The icon of a language ("languages.csharp").
  /// </summary>
  public bool TryGetIcon(LanguageSpec spec, out Image icon, IconStyle style = IconStyle.Default, IconSize size = IconSize.Default)
  {
    icon = null;
    if (spec is null)
      return false;
    return TryGetIcon($"languages.{spec.Taxon.NormalizedId}", out icon, style, size);
  }

  public override string ToString() => Name;
}
