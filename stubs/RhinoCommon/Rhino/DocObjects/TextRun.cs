// Stand-in for the host's text run: a piece of annotation text in one font.
namespace Rhino.DocObjects
{
  public class TextRun
  {
    readonly Font m_font;
    internal TextRun(string text, Font font) { Text = text; m_font = font; }
    public string Text { get; }
    public bool TryGetFont(out Font font)
    {
      font = m_font;
      return font != null;
    }
  }
}
