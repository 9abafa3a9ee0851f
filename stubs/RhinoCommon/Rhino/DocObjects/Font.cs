// Stand-in for the CAD host's font: a face name, checked against the fonts installed here and the
// fonts the host ships itself (drawn with a substitute face).
using System;
using System.Linq;

namespace Rhino.DocObjects
{
  [Serializable]
  public class Font : System.Runtime.Serialization.ISerializable
  {
    /// <summary>Binary serialization writes the font's fields.</summary>
    public void GetObjectData(System.Runtime.Serialization.SerializationInfo info, System.Runtime.Serialization.StreamingContext context)
    {
      Runtime.FieldSerializationProxy.Write(this, info);
    }
    public enum FontWeight { Unset = 0, Thin = 1, Ultralight = 2, Light = 3, Normal = 4, Medium = 5, Semibold = 6, Bold = 7, Ultrabold = 8, Heavy = 9 }
    public enum FontStyle { Unset = 0, Upright = 1, Italic = 2, Oblique = 3 }
    public enum FontStretch { Unset = 0, Ultracondensed = 1, Extracondensed = 2, Condensed = 3, Semicondensed = 4, Medium = 5, Semiexpanded = 6, Expanded = 7, Extraexpanded = 8, Ultraexpanded = 9 }

    public Font(string familyName) { FamilyName = familyName; }
    public Font(string familyName, FontWeight weight, FontStyle style, bool underlined, bool strikethrough)
    {
      FamilyName = familyName; Weight = weight; Style = style; Underlined = underlined; Strikeout = strikethrough;
    }

    public FontWeight Weight { get; } = FontWeight.Normal;
    public FontStyle Style { get; } = FontStyle.Upright;
    public FontStretch Stretch { get; } = FontStretch.Medium;
    public bool Underlined { get; }
    public bool Strikeout { get; }
    public bool Bold => Weight >= FontWeight.Semibold;
    public bool Italic => Style == FontStyle.Italic || Style == FontStyle.Oblique;
    public string EnglishFamilyName => FamilyName;
    public string FamilyPlusFaceName => FamilyName + " " + Description;
    public string PostScriptName => (FamilyName ?? string.Empty).Replace(" ", "") + (Description == "Regular" ? "" : "-" + Description.Replace(" ", ""));
    /// <summary>The face: weight and style, e.g. "Bold Italic" or "Regular".</summary>
    public string Description
    {
      get
      {
        var parts = new System.Collections.Generic.List<string>();
        if (Weight != FontWeight.Normal && Weight != FontWeight.Unset) parts.Add(Weight.ToString());
        if (Style == FontStyle.Italic || Style == FontStyle.Oblique) parts.Add(Style.ToString());
        return parts.Count == 0 ? "Regular" : string.Join(" ", parts);
      }
    }
    public bool IsSymbolFont
    {
      get { var n = FamilyName ?? string.Empty; return n.IndexOf("Symbol", StringComparison.OrdinalIgnoreCase) >= 0 || n.IndexOf("Wingdings", StringComparison.OrdinalIgnoreCase) >= 0 || n.IndexOf("Webdings", StringComparison.OrdinalIgnoreCase) >= 0; }
    }

    /// <summary>The fonts the host ships itself: its geometric tolerance symbol font.</summary>
    static readonly string[] s_host_fonts = { "Y14.5-2018" };

    /// <summary>The fonts installed here: each family in its regular face, and bold/italic faces where the family has them; then the host's own fonts.</summary>
    public static Font[] InstalledFonts()
    {
      var list = new System.Collections.Generic.List<Font>();
      using (var fonts = new System.Drawing.Text.InstalledFontCollection())
        foreach (var family in fonts.Families)
        {
          list.Add(new Font(family.Name));
          if (family.IsStyleAvailable(System.Drawing.FontStyle.Bold)) list.Add(new Font(family.Name, FontWeight.Bold, FontStyle.Upright, false, false));
          if (family.IsStyleAvailable(System.Drawing.FontStyle.Italic)) list.Add(new Font(family.Name, FontWeight.Normal, FontStyle.Italic, false, false));
        }
      list.AddRange(s_host_fonts.Select(n => new Font(n)));
      return list.ToArray();
    }
    /// <summary>The installed fonts by family: each family's regular, bold, italic and bold italic faces.</summary>
    public static FontQuartet[] InstalledFontsAsQuartets()
    {
      return InstalledFonts().GroupBy(f => f.QuartetName).Select(g => new FontQuartet(g.Key, g.Any(f => !f.Bold && !f.Italic), g.Any(f => f.Bold && !f.Italic), g.Any(f => f.Italic && !f.Bold), g.Any(f => f.Bold && f.Italic))).OrderBy(q => q.QuartetName).ToArray();
    }
    public static Font[] InstalledFonts(string familyName)
    {
      return InstalledFonts().Where(f => string.Equals(f.FamilyName, familyName, StringComparison.OrdinalIgnoreCase)).ToArray();
    }
    public static string[] AvailableFontFaceNames()
    {
      using (var fonts = new System.Drawing.Text.InstalledFontCollection())
        return fonts.Families.Select(f => f.Name).ToArray();
    }

    public string FamilyName { get; }
    /// <summary>The name of the family the regular, bold, italic and bold italic faces share.</summary>
    public string QuartetName => FamilyName;
    /// <summary>The quartet name in English (font names here have no localised forms).</summary>
    public string EnglishQuartetName => QuartetName;
    public string FaceName => FamilyName;
    /// <summary>The name the font is asked for by (its LOGFONT face name).</summary>
    public string LogfontName => FamilyName;

    /// <summary>The installed font of the family (quartet) with the given bold and italic face, or null.</summary>
    public static Font FromQuartetProperties(string quartetName, bool bold, bool italic)
    {
      var font = new Font(quartetName, bold ? FontWeight.Bold : FontWeight.Normal, italic ? FontStyle.Italic : FontStyle.Upright, false, false);
      return font.IsInstalled ? font : null;
    }
    /// <summary>True for single-stroke fonts, whose glyphs are open strokes. The stand-in reads no glyph outlines: the installed fonts count as outline fonts.</summary>
    public bool IsSingleStrokeFont => false;
    /// <summary>True for fonts made for engraving (single-stroke ones): none, as above.</summary>
    public bool IsEngravingFont => IsSingleStrokeFont;
    /// <summary>True for the host's geometric tolerance (feature control frame) symbol font.</summary>
    public bool IsGeometricToleranceFont => string.Equals(FamilyName, "Y14.5-2018", StringComparison.OrdinalIgnoreCase);

    public bool IsInstalled
    {
      get
      {
        if (s_host_fonts.Any(n => string.Equals(n, FamilyName, StringComparison.OrdinalIgnoreCase))) return true;
        using (var fonts = new System.Drawing.Text.InstalledFontCollection())
          return fonts.Families.Any(f => string.Equals(f.Name, FamilyName, StringComparison.OrdinalIgnoreCase));
      }
    }

    /// <summary>The font used in place of one that is not installed: the system's sans-serif face.</summary>
    public Font GetSubstituteFont()
    {
      return new Font(System.Drawing.FontFamily.GenericSansSerif.Name);
    }
  }
}
