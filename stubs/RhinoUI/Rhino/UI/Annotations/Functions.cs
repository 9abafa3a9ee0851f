// Stand-in for the host's annotation font helpers: between document fonts and Eto fonts.
namespace Rhino.UI.Annotations
{
  public static class Functions
  {
    /// <summary>The font new annotation text takes.</summary>
    public static Rhino.DocObjects.Font DefaultRhinoFont => new Rhino.DocObjects.Font("Arial");

    /// <summary>Whether an installed font family (quartet) has the name, ignoring case.</summary>
    public static bool QuartetNameIsInstalled(string quartetName)
    {
      if (string.IsNullOrEmpty(quartetName)) return false;
      foreach (var q in Rhino.DocObjects.Font.InstalledFontsAsQuartets())
        if (string.Equals(q.QuartetName, quartetName, System.StringComparison.OrdinalIgnoreCase)) return true;
      return false;
    }

    public static Eto.Drawing.Font FontToEto(Rhino.DocObjects.Font font) { return FontToEto(font, Eto.Drawing.FontDecoration.None); }
    public static Eto.Drawing.Font FontToEto(Rhino.DocObjects.Font font, Eto.Drawing.FontDecoration decoration)
    {
      var style = (font.Bold ? Eto.Drawing.FontStyle.Bold : Eto.Drawing.FontStyle.None) | (font.Italic ? Eto.Drawing.FontStyle.Italic : Eto.Drawing.FontStyle.None);
      return new Eto.Drawing.Font(font.FamilyName, Eto.Drawing.SystemFonts.Default().Size, style, decoration);
    }

    /// <summary>The installed document font of the family in the typeface (its bold and italic read from the name), or null.</summary>
    public static Rhino.DocObjects.Font RhinoFont(string familyName, string typefaceName)
    {
      var face = typefaceName ?? string.Empty;
      bool bold = face.IndexOf("Bold", System.StringComparison.OrdinalIgnoreCase) >= 0;
      bool italic = face.IndexOf("Italic", System.StringComparison.OrdinalIgnoreCase) >= 0 || face.IndexOf("Oblique", System.StringComparison.OrdinalIgnoreCase) >= 0;
      return Rhino.DocObjects.Font.FromQuartetProperties(familyName, bold, italic);
    }

    /// <summary>The installed document font of the quartet with the bold and italic asked for, or null.</summary>
    public static Rhino.DocObjects.Font RhinoFont(string quartetName, bool bold, bool italic)
    {
      return Rhino.DocObjects.Font.FromQuartetProperties(quartetName, bold, italic);
    }

    /// <summary>The installed font quartets, by name.</summary>
    public static Rhino.DocObjects.FontQuartet[] FontQuartets => Rhino.DocObjects.Font.InstalledFontsAsQuartets();
  }
}
