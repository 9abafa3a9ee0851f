// Stand-in for the host's display attributes: plain settings.
using System.Drawing;

namespace Rhino.Display
{
  public class DisplayPipelineAttributes
  {
    public Color ObjectColor { get; set; } = Color.Black;
    public string EnglishName { get; set; } = "Wireframe";
    public string LocalName => EnglishName;
    public bool ShadingEnabled { get; set; }
    public int PointRadius { get; set; } = 3;
    public int CurveThickness { get; set; } = 1;
  }
}
