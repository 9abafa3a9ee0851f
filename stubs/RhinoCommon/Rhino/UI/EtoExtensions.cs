// Stand-in for the host's Rhino.UI.EtoExtensions: conversions from Windows Forms types to Eto ones.
namespace Rhino.UI
{
  public static class EtoExtensions
  {
    // Window sizes and places, kept in the application settings by window type.
    const string WindowPositionsKey = "WindowPositions";

    /// <summary>Whether Eto drawing over a display pipeline that has to be rasterized is drawn in magenta (else skipped).</summary>
    public static bool ShowRasterizedDrawingInMagenta { get; set; }

    /// <summary>Gives the window the host's style (nothing to draw here).</summary>
    public static void UseRhinoStyle(Eto.Forms.Window window) { if (window != null) window.Style = "RhinoStyle"; }

    /// <summary>The settings a window of the type keeps its place in, or null when it has kept none.</summary>
    public static PersistentSettings SettingsChildFromWindowType(this Eto.Forms.Window window, System.Type type)
    {
      PersistentSettings positions, child;
      if (type == null || !PersistentSettings.RhinoAppSettings.TryGetChild(WindowPositionsKey, out positions)) return null;
      return positions.TryGetChild(type.FullName, out child) ? child : null;
    }

    /// <summary>Puts the window where a window of the type was last saved; false when none was.</summary>
    public static bool RestorePosition(this Eto.Forms.Window window, System.Type type)
    {
      var child = window.SettingsChildFromWindowType(type);
      if (child == null) return false;
      window.Location = new Eto.Drawing.Point(child.GetInteger("X", 0), child.GetInteger("Y", 0));
      int w = child.GetInteger("Width", 0), h = child.GetInteger("Height", 0);
      if (w > 0 && h > 0) window.Size = new Eto.Drawing.Size(w, h);
      return true;
    }

    public static void SavePosition(this Eto.Forms.Window window, System.Type type)
    {
      if (type == null) return;
      var positions = PersistentSettings.RhinoAppSettings.TryGetChild(WindowPositionsKey, out var p) ? p : PersistentSettings.RhinoAppSettings.AddChild(WindowPositionsKey);
      var child = positions.TryGetChild(type.FullName, out var c) ? c : positions.AddChild(type.FullName);
      child.SetInteger("X", window.Location.X);
      child.SetInteger("Y", window.Location.Y);
      child.SetInteger("Width", window.Size.Width);
      child.SetInteger("Height", window.Size.Height);
    }

    /// <summary>The icon as an Eto icon (its picture at the icon's size).</summary>
    public static Eto.Drawing.Icon ToEto(this System.Drawing.Icon icon, bool disposeIcon)
    {
      if (icon == null) return null;
      using (var bitmap = icon.ToBitmap())
      {
        var result = new Eto.Drawing.Icon(1f, bitmap.ToEto());
        if (disposeIcon) icon.Dispose();
        return result;
      }
    }
    public static System.Drawing.Color ToSystemDrawing(this Eto.Drawing.Color color) { return System.Drawing.Color.FromArgb(color.Ab, color.Rb, color.Gb, color.Bb); }
    public static Eto.Drawing.Color ToEto(this System.Drawing.Color color) { return Eto.Drawing.Color.FromArgb(color.R, color.G, color.B, color.A); }
    public static Eto.Drawing.Color ToEto(this Display.Color4f color) { return new Eto.Drawing.Color(color.R, color.G, color.B, color.A); }
    public static Eto.Drawing.Font ToEto(this DocObjects.Font font, float size) { return new Eto.Drawing.Font(font.FamilyName, size); }
    public static Eto.Drawing.Bitmap ToEto(this System.Drawing.Bitmap bitmap)
    {
      using (var stream = new System.IO.MemoryStream())
      {
        bitmap.Save(stream, System.Drawing.Imaging.ImageFormat.Png);
        stream.Position = 0;
        return new Eto.Drawing.Bitmap(stream);
      }
    }
    /// <summary>As ToEto, disposing the picture after when asked.</summary>
    public static Eto.Drawing.Bitmap ToEto(this System.Drawing.Bitmap bitmap, bool disposeBitmap)
    {
      if (bitmap == null) return null;
      var result = bitmap.ToEto();
      if (disposeBitmap) bitmap.Dispose();
      return result;
    }
    /// <summary>As ToEto, the clear parts of the picture taking the given colour first.</summary>
    public static Eto.Drawing.Bitmap ToEto(this System.Drawing.Bitmap bitmap, Eto.Drawing.Color transparentColor)
    {
      using (var copy = new System.Drawing.Bitmap(bitmap.Width, bitmap.Height, System.Drawing.Imaging.PixelFormat.Format32bppArgb))
      {
        using (var g = System.Drawing.Graphics.FromImage(copy))
        {
          g.Clear(transparentColor.ToSystemDrawing());
          g.DrawImage(bitmap, 0, 0, bitmap.Width, bitmap.Height);
        }
        return copy.ToEto();
      }
    }
    public static Eto.Drawing.Font ToEto(this System.Drawing.Font font)
    {
      var style = (font.Bold ? Eto.Drawing.FontStyle.Bold : Eto.Drawing.FontStyle.None) | (font.Italic ? Eto.Drawing.FontStyle.Italic : Eto.Drawing.FontStyle.None);
      return new Eto.Drawing.Font(font.FontFamily.Name, font.SizeInPoints, style);
    }

    /// <summary>A host screen point as an Eto screen point (this host's screens have one pixel per unit).</summary>
    public static Eto.Drawing.PointF ToEtoScreen(this Geometry.Point2d point, Eto.Forms.Screen screen) { return new Eto.Drawing.PointF((float)point.X, (float)point.Y); }
    static readonly System.Collections.Generic.Dictionary<string, Eto.Drawing.Rectangle> s_positions = new System.Collections.Generic.Dictionary<string, Eto.Drawing.Rectangle>();
    /// <summary>Keeps the window's place and size (by its type) for RestorePosition, for the session.</summary>
    public static void SavePosition(this Eto.Forms.Window window) { if (window != null) s_positions[window.GetType().FullName] = new Eto.Drawing.Rectangle(window.Location, window.Size); }
    /// <summary>Puts the window back where SavePosition left a window of its type; false when none was saved.</summary>
    public static bool RestorePosition(this Eto.Forms.Window window)
    {
      if (window == null || !s_positions.TryGetValue(window.GetType().FullName, out var r)) return false;
      window.Location = r.Location; window.Size = r.Size;
      return true;
    }
    /// <summary>Puts the window back where a window of the type was last saved (its strings have no translation here).</summary>
    public static void LocalizeAndRestore(this Eto.Forms.Window window, System.Type type) { window.RestorePosition(type); }
    /// <summary>Shows the form as a window owned by the host's main window for the document.</summary>
    public static void Show(this Eto.Forms.Form form, RhinoDoc doc) { form.Show(); }
    /// <summary>Runs a viewport pick for a dialog's pick button: with no window to hide, the pick runs straight away.</summary>
    public static void PushPickButton(Eto.Forms.Control control, System.EventHandler<System.EventArgs> pickHandler) { pickHandler?.Invoke(control, System.EventArgs.Empty); }
    /// <summary>Binds the control's text both ways to a value of the source; answers the control.</summary>
    public static TControl BindText<TControl, TSource>(this TControl control, TSource source, System.Func<TSource, string> getValue, System.Action<TSource, string> setValue)
      where TControl : Eto.Forms.TextControl
    {
      control.TextBinding.Bind(() => getValue(source), value => setValue(source, value));
      return control;
    }
  }
}
