/*
 * Colour held as cyan, magenta, yellow and key in readonly fields, each clipped to 0..1 on
 * construction, and converted to RGB through the base class helpers. It never reports high dynamic
 * range.
 */
using System.Drawing;

namespace CurveComponents.Colours
{
  public class CmykColour : Colour
  {
    private readonly double _c;
    private readonly double _m;
    private readonly double _y;
    private readonly double _k;

    public CmykColour(Color color)
      : base(color.A * ByteFactor)
    {
      double c, m, y, k;
      RgbToCmyk(
        color.R * ByteFactor, color.G * ByteFactor,
        color.B * ByteFactor,
        out c, out m, out y, out k);
      _c = Clip0To1(c);
      _m = Clip0To1(m);
      _y = Clip0To1(y);
      _k = Clip0To1(k);
    }

    /// <summary>
    /// 1f widens to alpha 1.0, so a colour built without an alpha is opaque.
    /// </summary>
    public CmykColour(double cyan, double magenta, double yellow, double key) : this(cyan, magenta, yellow, key, 1f){}

    public CmykColour(double cyan, double magenta,
                      double yellow, double key, double alpha) : base(alpha)
    {
      _c = Clip0To1(cyan);
      _m = Clip0To1(magenta);
      _y = Clip0To1(yellow);
      _k = Clip0To1(key);
    }

    public override ColourSpace Space
    {
      get { return ColourSpace.Cmyk; }
    }

    public override bool HighDynamicRange
    {
      get { return false; }
    }

    public double C
    {
      get { return _c; }
    }

    public double M
    {
      get { return _m; }
    }

    public double Y
    {
      get { return _y; }
    }

    public double K
    {
      get { return _k; }
    }

    public override RgbColour ToRgbColour()
    {
      double r, g, b;
      // The converted colour keeps this colour's alpha.
      CmykToRgb(C, M, Y, K, out r, out g, out b);
      return new RgbColour(r, g, b, Alpha);
    }
  }
}
