// Stand-in for the CAD host's font: a face name, checked against the fonts installed here.
using System;
using System.Linq;

namespace Rhino.DocObjects
{
  public class Font
  {
    public Font(string familyName) { FamilyName = familyName; }

    public string FamilyName { get; }
    public string FaceName => FamilyName;
    /// <summary>The name the font is asked for by (its LOGFONT face name).</summary>
    public string LogfontName => FamilyName;

    public bool IsInstalled
    {
      get
      {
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
