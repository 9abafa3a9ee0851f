// Stand-in for the host's text log: the lines printed to it, with indenting, read back as text.
using System.Text;

namespace Rhino.FileIO
{
  public class TextLog : System.IDisposable
  {
    readonly StringBuilder m_text = new StringBuilder();
    int m_indent;
    bool m_line_start = true;

    public TextLog() { }
    public int IndentSize { get; set; } = 2;
    public void PushIndent() { m_indent++; }
    public void PopIndent() { if (m_indent > 0) m_indent--; }
    public void Print(string text)
    {
      foreach (var c in text ?? string.Empty)
      {
        if (m_line_start && c != '\n') m_text.Append(' ', m_indent * IndentSize);
        m_text.Append(c);
        m_line_start = c == '\n';
      }
    }
    public void Print(string format, params object[] args) { Print(string.Format(format, args)); }
    public void PrintWrappedText(string text, int lineLength) { Print(text); }
    public override string ToString() { return m_text.ToString(); }
    /// <summary>Clears the text printed so far.</summary>
    public void ResetString() { m_text.Clear(); m_line_start = true; }
    public void Dispose() { }
  }
}
