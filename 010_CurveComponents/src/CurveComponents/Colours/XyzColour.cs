/*
 * CIE XYZ colour with readonly, unclipped components that links RGB and the CIE spaces. A GDI
 * colour comes in through RgbToXyz, RGB comes back through XyzToRgb, and Lab and LCh are derived
 * from XYZ, with LCh going through Lab. It is never reported as high dynamic range.
 */
using System;
using System.Drawing;

namespace CurveComponents.Colours
{
  public class XyzColour : Colour
  {
    private readonly double _x;
    private readonly double _y;
    private readonly double _z;

    public XyzColour(double x, double y, double z) : this(x, y, z, 1f){}

    public XyzColour(Color color) : base(color.A * ByteFactor)
    {
      double x, y, z;
      // Byte channels are scaled by ByteFactor first, as in the other GDI constructors.
      RgbToXyz(color.R * ByteFactor, color.G * ByteFactor, color.B * ByteFactor, out x, out y, out z);
      _x = x;
      _y = y;
      _z = z;
    }

    public XyzColour(double x, double y, double z, double alpha) : base(alpha)
    {
      _x = x;
      _y = y;
      _z = z;
    }

    public override ColourSpace Space
    {
      get { return ColourSpace.CieXyz; }
    }

    public override bool HighDynamicRange
    {
      get { return false; }
    }

    public double X
    {
      get { return _x; }
    }

    public double Y
    {
      get { return _y; }
    }

    public double Z
    {
      get { return _z; }
    }

    public override RgbColour ToRgbColour()
    {
      double r, g, b;
      XyzToRgb(X, Y, Z, out r, out g, out b);
      return new RgbColour(r, g, b, Alpha);
    }

    public LabColour ToLabColour()
    {
      double l, a, b;
      XyzToLab(X, Y, Z, out l, out a, out b);
      return new LabColour(l, a, b, Alpha);
    }

    /// <summary>
    /// LCh is reached through Lab, and lightness passes through unchanged.
    /// </summary>
    public LchColour ToLchColour()
    {
      double l, a, b;
      XyzToLab(X, Y, Z, out l, out a, out b);
      double c, h;
      LabToLch(l, a, b, out c, out h);
      return new LchColour(l, c, h, Alpha);
    }

    /// <summary>
    /// Clamps each component on its own to the range from zero to XRange, YRange or ZRange from the
    /// base class; alpha is kept.
    /// </summary>
    public override IColour Normalise()
    {
      double x = Math.Min(Math.Max(_x, 0), XRange);
      double y = Math.Min(Math.Max(_y, 0), YRange);
      double z = Math.Min(Math.Max(_z, 0), ZRange);
      return new XyzColour(x, y, z, Alpha);
    }
  }
}
