/*
 * Colour spaces the colour types report, and their shared contract: alpha, a high dynamic range
 * test, RGB and GDI conversion, and normalisation.
 */
using System.Drawing;

namespace CurveComponents.Colours
{
  public enum ColourSpace
  {
    Rgb,
    Hsv,
    Cmyk,
    CieXyz,
    CieLab,
    CieLch,
    Spectral
  }

  public interface IColour
  {
    ColourSpace Space { get; }
    bool HighDynamicRange { get; }
    double Alpha { get; }
    int AlphaInteger { get; }
    System.Drawing.Color ToGdiColor();
    RgbColour ToRgbColour();
    IColour Normalise();
  }
}
