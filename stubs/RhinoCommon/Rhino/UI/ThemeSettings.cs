// Stand-in for the host's user interface theme colours (the light theme).
using Eto.Drawing;

namespace Rhino.UI
{
  public static class ThemeSettings
  {
    static Color C(int argb) { return Color.FromArgb(argb); }

    public sealed class StateColors
    {
      internal StateColors(Color background, Color border, Color text) { Background = background; Border = border; Text = text; }
      public Color Background { get; }
      public Color Border { get; }
      public Color Text { get; }
    }
    public sealed class ButtonColors
    {
      /// <summary>
      /// These colours are fixed light-theme values; the host takes them from the user's current
      /// theme, so the values read here can differ from the host's.
      /// </summary>
      public StateColors Enabled { get; } = new StateColors(C(unchecked((int)0xFFF0F0F0)), C(unchecked((int)0xFFADADAD)), C(unchecked((int)0xFF000000)));
      public StateColors EnabledHover { get; } = new StateColors(C(unchecked((int)0xFFE5F1FB)), C(unchecked((int)0xFF0078D7)), C(unchecked((int)0xFF000000)));
      public StateColors EnabledPressed { get; } = new StateColors(C(unchecked((int)0xFFCCE4F7)), C(unchecked((int)0xFF005499)), C(unchecked((int)0xFF000000)));
      public StateColors Checked { get; } = new StateColors(C(unchecked((int)0xFFCCE8FF)), C(unchecked((int)0xFF99D1FF)), C(unchecked((int)0xFF000000)));
      public StateColors CheckedHover { get; } = new StateColors(C(unchecked((int)0xFFB8DEFF)), C(unchecked((int)0xFF0078D7)), C(unchecked((int)0xFF000000)));
      public StateColors CheckedPressed { get; } = new StateColors(C(unchecked((int)0xFFA3D3FF)), C(unchecked((int)0xFF005499)), C(unchecked((int)0xFF000000)));
    }
    public sealed class TabColors
    {
      public StateColors Default { get; } = new StateColors(C(unchecked((int)0xFFF0F0F0)), C(unchecked((int)0xFFD9D9D9)), C(unchecked((int)0xFF000000)));
      public StateColors Checked { get; } = new StateColors(C(unchecked((int)0xFFFFFFFF)), C(unchecked((int)0xFFADADAD)), C(unchecked((int)0xFF000000)));
    }
    public sealed class TextColors
    {
      public Color Enabled { get; } = C(unchecked((int)0xFF000000));
      public Color Disabled { get; } = C(unchecked((int)0xFF6D6D6D));
      public Color Highlight { get; } = C(unchecked((int)0xFFFFFFFF));
      public Color HighlightHover { get; } = C(unchecked((int)0xFFFFFFFF));
    }
    public sealed class FrameColors
    {
      public Color Background { get; } = C(unchecked((int)0xFFF0F0F0));
      public Color Edge { get; } = C(unchecked((int)0xFFA0A0A0));
      public Color GripperDot { get; } = C(unchecked((int)0xFF808080));
      public Color Highlight { get; } = C(unchecked((int)0xFF0078D7));
      public Color HighlightHover { get; } = C(unchecked((int)0xFF1A8AE5));
      public ButtonColors Button { get; } = new ButtonColors();
      public TabColors Tab { get; } = new TabColors();
      public TextColors Text { get; } = new TextColors();
    }
    public sealed class ListColors
    {
      public StateColors Enabled { get; } = new StateColors(C(unchecked((int)0xFFFFFFFF)), C(unchecked((int)0xFFD9D9D9)), C(unchecked((int)0xFF000000)));
      public StateColors Selected { get; } = new StateColors(C(unchecked((int)0xFF0078D7)), C(unchecked((int)0xFF0078D7)), C(unchecked((int)0xFFFFFFFF)));
    }
    public sealed class ContentColors
    {
      public Color Background { get; } = C(unchecked((int)0xFFFFFFFF));
      public Color Highlight { get; } = C(unchecked((int)0xFF0078D7));
      public ButtonColors Button { get; } = new ButtonColors();
      public ListColors List { get; } = new ListColors();
      /// <summary>Text entry boxes: the colours of a list.</summary>
      public ListColors Entry { get; } = new ListColors();
      public Color Divider { get; } = C(unchecked((int)0xFFD9D9D9));
      public TabColors Tab { get; } = new TabColors();
      public TextColors Text { get; } = new TextColors();
      /// <summary>Every setting of the content theme by its dotted path (for example "Button.Enabled.Background"), with its value.</summary>
      public System.Collections.Generic.IEnumerable<(string Id, object Value)> Enumerate() { return Walk(this, null); }
    }
    static System.Collections.Generic.IEnumerable<(string Id, object Value)> Walk(object group, string prefix)
    {
      foreach (var p in group.GetType().GetProperties())
      {
        var value = p.GetValue(group);
        string id = prefix == null ? p.Name : prefix + "." + p.Name;
        if (value != null && value.GetType().DeclaringType == typeof(ThemeSettings))
          foreach (var inner in Walk(value, id)) yield return inner;
        else
          yield return (id, value);
      }
    }

    /// <summary>Raised when the theme changes (it never does in this host).</summary>
    public static event System.EventHandler ThemeChanged;
    internal static void OnThemeChanged() { ThemeChanged?.Invoke(null, System.EventArgs.Empty); }
    public static FrameColors Frame { get; } = new FrameColors();
    public static ContentColors Content { get; } = new ContentColors();
  }
}
