// Stand-in for the host's text run: a piece of annotation text in one font.
namespace Rhino.DocObjects
{
  public class TextRun
  {
    readonly Font m_font;
    internal TextRun(string text, Font font) { Text = text; m_font = font; }
    /// <summary>An empty run, of the kind its RunType is set to.</summary>
    public TextRun() { Text = string.Empty; }
    public TextRun(Font font, double textHeight, double stackScale, System.Drawing.Color color, bool bold, bool italic, bool underline, bool strikethrough, string text)
    {
      Text = text ?? string.Empty; m_font = font; TextHeight = textHeight;
    }
    public string Text { get; }
    public double TextHeight { get; }
    public TextRunType RunType { get; set; } = TextRunType.String;
    public bool TryGetFont(out Font font)
    {
      font = m_font;
      return font != null;
    }
  }
}
