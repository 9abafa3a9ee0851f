// Stand-in for the host's Rhino.UI.EtoExtensions: conversions from Windows Forms types to Eto ones.
namespace Rhino.UI
{
  public static class EtoExtensions
  {
    public static System.Drawing.Color ToSystemDrawing(this Eto.Drawing.Color color) { return System.Drawing.Color.FromArgb(color.Ab, color.Rb, color.Gb, color.Bb); }
    public static Eto.Drawing.Color ToEto(this System.Drawing.Color color) { return Eto.Drawing.Color.FromArgb(color.R, color.G, color.B, color.A); }
    public static Eto.Drawing.Color ToEto(this Display.Color4f color) { return new Eto.Drawing.Color(color.R, color.G, color.B, color.A); }
    public static Eto.Drawing.Font ToEto(this DocObjects.Font font, float size) { return new Eto.Drawing.Font(font.FamilyName, size); }
    public static Eto.Drawing.Font ToEto(this System.Drawing.Font font)
    {
      var style = (font.Bold ? Eto.Drawing.FontStyle.Bold : Eto.Drawing.FontStyle.None) | (font.Italic ? Eto.Drawing.FontStyle.Italic : Eto.Drawing.FontStyle.None);
      return new Eto.Drawing.Font(font.FontFamily.Name, font.SizeInPoints, style);
    }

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
