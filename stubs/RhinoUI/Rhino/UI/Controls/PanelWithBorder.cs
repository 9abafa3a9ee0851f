// Stand-in for the host's panel drawn with a coloured border around its content.
using Eto.Drawing;
using Eto.Forms;

namespace Rhino.UI.Controls
{
  public class PanelWithBorder : Panel
  {
    int m_thickness;
    public Color BorderColor { get; set; } = Colors.Black;
    /// <summary>The border's width in pixels; the content sits inside it.</summary>
    public int BorderThickness { get => m_thickness; set { m_thickness = value; Padding = new Padding(value); } }
  }
}
