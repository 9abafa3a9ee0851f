// Stand-in for the host's view model of the dot dialog: the dot's texts, font and pixel height.
using Rhino.Geometry;

namespace Rhino.UI.ViewModels
{
  public class TextDotViewModel : ViewModel
  {
    string m_text = string.Empty, m_text2 = string.Empty, m_font = "Arial";
    int m_height = 14;
    public TextDotViewModel(TextDot dot)
    {
      if (dot == null) return;
      m_text = dot.Text ?? string.Empty; m_text2 = dot.SecondaryText ?? string.Empty; m_font = dot.FontFace ?? "Arial"; m_height = dot.FontHeight;
    }
    public string Text { get { return m_text; } set { SetProperty(value, ref m_text); } }
    public string Text2 { get { return m_text2; } set { SetProperty(value, ref m_text2); } }
    public string FontFace { get { return m_font; } set { SetProperty(value, ref m_font); } }
    public int PixelHeight { get { return m_height; } set { SetProperty(value, ref m_height); } }

    /// <summary>A dot with the current texts, font and height, from a copy of the given dot (or a new one).</summary>
    public TextDot CreateDotFromCurrentState(TextDot from)
    {
      var dot = from == null ? new TextDot(Text, Point3d.Origin) : (TextDot)from.Duplicate();
      dot.Text = Text;
      dot.SecondaryText = string.IsNullOrEmpty(Text2) ? null : Text2;
      dot.FontFace = FontFace;
      if (PixelHeight > 0) dot.FontHeight = PixelHeight;
      return dot;
    }
  }
}
