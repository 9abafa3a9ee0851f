// Stand-in for the host's Rhino.UI.EtoExtensions: conversions from Windows Forms types to Eto ones.
namespace Rhino.UI
{
  public static class EtoExtensions
  {
    public static Eto.Drawing.Font ToEto(this System.Drawing.Font font)
    {
      var style = (font.Bold ? Eto.Drawing.FontStyle.Bold : Eto.Drawing.FontStyle.None) | (font.Italic ? Eto.Drawing.FontStyle.Italic : Eto.Drawing.FontStyle.None);
      return new Eto.Drawing.Font(font.FontFamily.Name, font.SizeInPoints, style);
    }
  }
}
