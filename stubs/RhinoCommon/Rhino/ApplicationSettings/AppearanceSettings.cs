// Stand-in for the host's appearance settings: the program runs in English.
namespace Rhino.ApplicationSettings
{
  /// <summary>
  /// LanguageIdentifier below is fixed at 1033 in this stub, whereas Rhino reports the language the
  /// running application uses.
  /// </summary>
  public static class AppearanceSettings
  {
    /// <summary>The language of the user interface, as a Windows locale id (1033: English, United States).</summary>
    public static int LanguageIdentifier => 1033;
    /// <summary>The size (in points) of the command prompt font.</summary>
    public static int CommandPromptFontSize { get; set; } = 10;
    /// <summary>
    /// In this stub a PaintColor missing from this table gives SystemColors.Control, and a
    /// WidgetColor missing from s_widget gives black, whereas Rhino keeps a colour of its own for
    /// each value.
    /// </summary>
    static readonly System.Collections.Generic.Dictionary<PaintColor, System.Drawing.Color> s_paint = new System.Collections.Generic.Dictionary<PaintColor, System.Drawing.Color>
    {
      { PaintColor.NormalStart, System.Drawing.Color.FromArgb(240, 240, 240) }, { PaintColor.NormalEnd, System.Drawing.Color.FromArgb(240, 240, 240) },
      { PaintColor.NormalBorder, System.Drawing.Color.FromArgb(173, 173, 173) }, { PaintColor.HotStart, System.Drawing.Color.FromArgb(229, 241, 251) },
      { PaintColor.HotEnd, System.Drawing.Color.FromArgb(229, 241, 251) }, { PaintColor.HotBorder, System.Drawing.Color.FromArgb(0, 120, 215) },
      { PaintColor.PressedStart, System.Drawing.Color.FromArgb(204, 228, 247) }, { PaintColor.PressedEnd, System.Drawing.Color.FromArgb(204, 228, 247) },
      { PaintColor.PressedBorder, System.Drawing.Color.FromArgb(0, 84, 153) }, { PaintColor.TextEnabled, System.Drawing.Color.Black },
      { PaintColor.TextDisabled, System.Drawing.Color.FromArgb(109, 109, 109) }, { PaintColor.PanelBackground, System.Drawing.Color.FromArgb(240, 240, 240) },
      { PaintColor.ActiveViewportTitle, System.Drawing.Color.FromArgb(0, 120, 215) }, { PaintColor.InactiveViewportTitle, System.Drawing.Color.FromArgb(240, 240, 240) },
    };
    /// <summary>The interface colour for the code (the light scheme).</summary>
    public static System.Drawing.Color GetPaintColor(PaintColor whichColor) { return s_paint.TryGetValue(whichColor, out var c) ? c : System.Drawing.SystemColors.Control; }
    public static void SetPaintColor(PaintColor whichColor, System.Drawing.Color c) { s_paint[whichColor] = c; }
    public static System.Drawing.Color DefaultLayerColor { get; set; } = System.Drawing.Color.Black;
    public static System.Drawing.Color LockedObjectColor { get; set; } = System.Drawing.Color.FromArgb(105, 105, 105);
    public static System.Drawing.Color SelectedObjectColor { get; set; } = System.Drawing.Color.Yellow;
    public static System.Drawing.Color FeedbackColor { get; set; } = System.Drawing.Color.Black;
    public static System.Drawing.Color TrackingColor { get; set; } = System.Drawing.Color.White;
    public static System.Drawing.Color ViewportBackgroundColor { get; set; } = System.Drawing.Color.FromArgb(190, 190, 190);
    public static System.Drawing.Color CrosshairColor { get; set; } = System.Drawing.Color.Black;
    public static System.Drawing.Color CurrentLayerBackgroundColor { get; set; } = System.Drawing.Color.FromArgb(192, 192, 192);
    static readonly System.Collections.Generic.Dictionary<WidgetColor, System.Drawing.Color> s_widget = new System.Collections.Generic.Dictionary<WidgetColor, System.Drawing.Color>
    {
      { WidgetColor.UAxisColor, System.Drawing.Color.FromArgb(150, 0, 0) }, { WidgetColor.VAxisColor, System.Drawing.Color.FromArgb(0, 150, 0) },
      { WidgetColor.WAxisColor, System.Drawing.Color.FromArgb(0, 0, 150) },
    };
    /// <summary>The colour of the widget (gumball and grip axes).</summary>
    public static System.Drawing.Color GetWidgetColor(WidgetColor whichColor) { return s_widget.TryGetValue(whichColor, out var c) ? c : System.Drawing.Color.Black; }
    public static void SetWidgetColor(WidgetColor whichColor, System.Drawing.Color c) { s_widget[whichColor] = c; }
  }
}
