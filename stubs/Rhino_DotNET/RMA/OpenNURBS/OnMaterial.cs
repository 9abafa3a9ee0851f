// Stand-in for the older host API's material.
using System.Drawing;

namespace RMA.OpenNURBS
{
  public class OnMaterial : IOnMaterial
  {
    public const double MaxShine = 255.0;
    public OnMaterial() { }
    public OnColor m_diffuse = new OnColor(128, 128, 128);
    public OnColor m_ambient = new OnColor(0, 0, 0);
    public OnColor m_emission = new OnColor(0, 0, 0);
    public OnColor m_specular = new OnColor(255, 255, 255);
    public double m_shine;
    public double m_transparency;
    public OnColor m_transparent = new OnColor(255, 255, 255);
    public bool IsValid() { return m_transparency >= 0 && m_transparency <= 1 && m_shine >= 0 && m_shine <= MaxShine; }
    public void SetDiffuse(Color c) { m_diffuse = new OnColor(c); }
    /// <summary>
    /// Stores any value as given; the host's material clamps transparency to 0..1.
    /// </summary>
    public void SetTransparency(double t) { m_transparency = t; }
  }
}
