// Stand-in for the host's font quartet: a font family with the faces it has (regular, bold, italic, bold italic).
namespace Rhino.DocObjects
{
  public class FontQuartet
  {
    public FontQuartet(string quartetName, bool hasRegularFont, bool hasBoldFont, bool hasItalicFont, bool hasBoldItalicFont)
    {
      QuartetName = quartetName;
      HasRegularFont = hasRegularFont;
      HasBoldFont = hasBoldFont;
      HasItalicFont = hasItalicFont;
      HasBoldItalicFont = hasBoldItalicFont;
    }
    public string QuartetName { get; }
    public bool HasRegularFont { get; }
    public bool HasBoldFont { get; }
    public bool HasItalicFont { get; }
    public bool HasBoldItalicFont { get; }
    public override string ToString() => QuartetName;
  }
}
