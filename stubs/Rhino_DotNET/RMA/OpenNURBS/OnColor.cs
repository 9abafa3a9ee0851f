// Stand-in for the older host API's colour.
using System.Drawing;

namespace RMA.OpenNURBS
{
  public class OnColor : IOnColor
  {
    Color m_color = Color.Black;
    public OnColor() { }
    public OnColor(int red, int green, int blue) { m_color = Color.FromArgb(red, green, blue); }
    public OnColor(int red, int green, int blue, int alpha) { m_color = Color.FromArgb(alpha, red, green, blue); }
    public OnColor(Color color) { m_color = color; }
    public OnColor(IOnColor color) : this(color.Red, color.Green, color.Blue, color.Alpha) { }
    public int Red => m_color.R;
    public int Green => m_color.G;
    public int Blue => m_color.B;
    /// <summary>
    /// Alpha is System.Drawing's here (255 opaque), unlike the host's colour (0 opaque).
    /// </summary>
    public int Alpha => m_color.A;
    public void SetRGB(int red, int green, int blue) { m_color = Color.FromArgb(m_color.A, red, green, blue); }
    public Color ToColor() { return m_color; }
    public static explicit operator Color(OnColor c) { return c.m_color; }
  }
}
