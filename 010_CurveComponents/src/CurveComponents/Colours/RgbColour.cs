/*
 * RGB colour whose readonly channels are doubles clipped at zero but not above, so values over 1
 * stand for high dynamic range light. The integer and GDI constructors scale byte values by
 * ByteFactor and funnel into the double constructor. Arithmetic operators work channel by channel
 * and average alpha. Every colour type reaches a GDI colour through ToRgbColour, and this class
 * converts onward to HSV, CMYK and XYZ.
 */
using System;

namespace CurveComponents.Colours
{
  public class RgbColour : Colour
  {
    private readonly double _r;
    private readonly double _g;
    private readonly double _b;

    public RgbColour(double red, double green, double blue) : this(red, green, blue, 1f){}
    /// <summary>
    /// The integer overload passes alpha 255, so the colour is opaque after scaling.
    /// </summary>
    public RgbColour(int red, int green, int blue) : this (red, green, blue, 255){}

    public RgbColour(int red, int green, int blue, int alpha) : this(red * ByteFactor, green * ByteFactor,
      blue * ByteFactor, alpha * ByteFactor){}

    /// <summary>
    /// GDI byte channels go through the integer constructor so they are scaled like any other
    /// integer input.
    /// </summary>
    public RgbColour(System.Drawing.Color color) : this(color.R, color.G, color.B, color.A){}
    public RgbColour(double red, double green, double blue, double alpha) : base(alpha)
    {
      // Negative inputs become zero, and this also applies to results of the subtraction operator.
      _r = Clip0ToInfinity(red);
      _g = Clip0ToInfinity(green);
      _b = Clip0ToInfinity(blue);
    }

    public static RgbColour operator +(RgbColour c1, RgbColour c2)
    {
      if (c1 == null) throw new ArgumentNullException("c1");
      if (c2 == null) throw new ArgumentNullException("c2");

      // Channels add without an upper limit, and alpha is the mean, so alphas of 1.0 and 0.5 give
      // 0.75.
      return new RgbColour(c1.R + c2.R, c1.G + c2.G, c1.B + c2.B, 0.5 * (c1.Alpha + c2.Alpha));
    }

    public static RgbColour operator -(RgbColour c1, RgbColour c2)
    {
      if (c1 == null) throw new ArgumentNullException("c1");
      if (c2 == null) throw new ArgumentNullException("c2");

      // A channel that would go negative, such as 0.2 minus 0.5, ends up at 0 through the
      // constructor.
      return new RgbColour(c1.R - c2.R, c1.G - c2.G, c1.B - c2.B, 0.5 * (c1.Alpha + c2.Alpha));
    }


    public static RgbColour operator *(RgbColour c1, RgbColour c2)
    {
      if (c1 == null) throw new ArgumentNullException("c1");
      if (c2 == null) throw new ArgumentNullException("c2");

      // Channel-wise product; alpha is averaged, not multiplied.
      return new RgbColour(c1.R * c2.R, c1.G * c2.G, c1.B * c2.B, 0.5 * (c1.Alpha + c2.Alpha));
    }

    public override ColourSpace Space
    {
      get { return ColourSpace.Rgb; }
    }

    public override bool HighDynamicRange
    {
      get
      {
        if (R > 1.0) return true;
        if (G > 1.0) return true;
        if (B > 1.0) return true;
        return false;
      }
    }

    public double R
    {
      get { return _r; }
    }

    public double G
    {
      get { return _g; }
    }

    public double B
    {
      get { return _b; }
    }

    public override System.Drawing.Color ToGdiColor()
    {
      // Scales to 0..255 by truncation and then clips, so R 0.5 gives 127 and R 1.8 gives 255.
      var r = Clip0To255((int) (R * 255.0));
      var g = Clip0To255((int) (G * 255.0));
      var b = Clip0To255((int) (B * 255.0));
      var a = Clip0To255((int) (Alpha * 255.0));
      return System.Drawing.Color.FromArgb(a, r, g, b);
    }

    public override RgbColour ToRgbColour()
    {
      // Returns this same instance rather than a copy.
      return this;
    }

    public HsvColour ToHsvColour()
    {
      double h, s, v;
      RgbToHsv(R, G, B, out h, out s, out v);
      return new HsvColour(h, s, v, Alpha);
    }

    public CmykColour ToCmykColour()
    {
      double c, m, y, k;
      RgbToCmyk(R, G, B, out c, out m, out y, out k);
      return new CmykColour(c, m, y, k, Alpha);
    }

    public XyzColour ToXyzColour()
    {
      double x, y, z;
      RgbToXyz(R, G, B, out x, out y, out z);
      return new XyzColour(x, y, z, Alpha);
    }

    /// <summary>
    /// Only high dynamic range colours are rescaled, through the base Normalise helper; any other
    /// colour is returned as is.
    /// </summary>
    public override IColour Normalise()
    {
      if (HighDynamicRange)
      {
        double r = R;
        double g = G;
        double b = B;
        Normalise(ref r, ref g, ref b);
        return new RgbColour(r, g, b, Alpha);
      }
      return this;
    }
  }
}
