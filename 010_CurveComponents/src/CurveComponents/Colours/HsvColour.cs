/*
 * Colour held as hue, saturation and value in readonly fields. Hue and saturation are clipped to
 * 0..1 but value is clipped only at zero, so a value above 1 marks the colour as high dynamic
 * range.
 */
using System.Drawing;

namespace CurveComponents.Colours
{
  public class HsvColour : Colour
  {
    private readonly double _h;
    private readonly double _s;
    private readonly double _v;

    public HsvColour(double hue, double saturation, double value) : this(hue, saturation, value, 1f){}

    public HsvColour(Color color) : base(color.A * ByteFactor)
    {
      double h, s, v;
      RgbToHsv(color.R * ByteFactor, color.G * ByteFactor, color.B * ByteFactor, out h, out s, out v);
      _h = Clip0To1(h);
      _s = Clip0To1(s);
      // Value is left unbounded above, unlike hue and saturation.
      _v = Clip0ToInfinity(v);
    }

    public HsvColour(double hue, double saturation, double value, double alpha)
      : base(alpha)
    {
      _h = Clip0To1(hue);
      _s = Clip0To1(saturation);
      _v = Clip0ToInfinity(value);
    }

    public override ColourSpace Space
    {
      get { return ColourSpace.Hsv; }
    }

    public override bool HighDynamicRange
    {
      get { return V > 1.0; }
    }

    public double H
    {
      get { return _h; }
    }

    public double S
    {
      get { return _s; }
    }

    public double V
    {
      get { return _v; }
    }

    public override RgbColour ToRgbColour()
    {
      double red, green, blue;
      HsvToRgb(H, S, V, out red, out green, out blue);
      return new RgbColour(red, green, blue, Alpha);
    }

    /// <summary>
    /// A high dynamic range colour has its value reset to 1 with hue, saturation and alpha kept, so
    /// H 0.3, S 0.5, V 2.4 becomes V 1.0; other colours are returned unchanged.
    /// </summary>
    public override IColour Normalise()
    {
      if (HighDynamicRange)
        return new HsvColour(H, S, 1.0, Alpha);
      return this;
    }
  }
}
