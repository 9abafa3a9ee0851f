// Stand-in for the older host API's display material.
using RMA.OpenNURBS;

namespace RMA.Rhino
{
  public class MDisplayPipelineMaterial
  {
    public MDisplayPipelineMaterial() { }
    public MDisplayPipelineMaterial(MDisplayPipelineMaterial other)
    {
      m_diffuse = new OnColor(other.m_diffuse); m_emission = new OnColor(other.m_emission); m_specular = new OnColor(other.m_specular);
      m_transparent = new OnColor(other.m_transparent); m_shine = other.m_shine; m_transparency = other.m_transparency;
    }
    public MDisplayPipelineMaterial(OnMaterial material)
    {
      m_diffuse = new OnColor(material.m_diffuse); m_emission = new OnColor(material.m_emission); m_specular = new OnColor(material.m_specular);
      m_transparent = new OnColor(material.m_transparent); m_shine = material.m_shine; m_transparency = material.m_transparency;
    }
    public OnColor m_diffuse = new OnColor(128, 128, 128);
    public OnColor m_emission = new OnColor(0, 0, 0);
    public OnColor m_specular = new OnColor(255, 255, 255);
    public OnColor m_transparent = new OnColor(255, 255, 255);
    public double m_shine;
    public double m_transparency;
  }
}
