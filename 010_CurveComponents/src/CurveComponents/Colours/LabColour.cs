/*
 * CIE L*a*b* colour with readonly components that are stored unclipped. A GDI colour enters
 * through RGB, then XYZ, then Lab, and conversion back to RGB reverses that route through XYZ. LCh
 * is reached directly from Lab. It is never reported as high dynamic range.
 */
using System;
using System.Linq;
using System.Drawing;

namespace CurveComponents.Colours
{
  public class LabColour : Colour
  {
    private readonly double _l;
    private readonly double _a;
    private readonly double _b;

    public LabColour(Color color) : base(color.A * ByteFactor)
    {
      double x, y, z;
      RgbToXyz(color.R * ByteFactor, color.G * ByteFactor, color.B * ByteFactor, out x, out y, out z);
      double l, a, b;
      XyzToLab(x, y, z, out l, out a, out b);
      // The computed values are stored as they are; no Lab value is clipped on construction.
      _l = l;
      _a = a;
      _b = b;
    }

    public LabColour(double l, double a, double b) : this(l, a, b, 1f){}

    public LabColour(double l, double a, double b, double alpha) : base(alpha)
    {
      _l = l;
      _a = a;
      _b = b;
    }

    public override ColourSpace Space
    {
      get { return ColourSpace.CieLab; }
    }

    public override bool HighDynamicRange
    {
      get { return false; }
    }

    public double L
    {
      get { return _l; }
    }

    public double A
    {
      get { return _a; }
    }

    public double B
    {
      get { return _b; }
    }

    public override RgbColour ToRgbColour()
    {
      double x, y, z;
      LabToXyz(L, A, B, out x, out y, out z);
      double r, g, b;
      XyzToRgb(x, y, z, out r, out g, out b);
      return new RgbColour(r, g, b, Alpha);
    }

    public XyzColour ToXyzColour()
    {
      double x, y, z;
      LabToXyz(L, A, B, out x, out y, out z);
      return new XyzColour(x, y, z, Alpha);
    }

    public LchColour ToLchColour()
    {
      double c, h;
      LabToLch(L, A, B, out c, out h);
      return new LchColour(L, c, h, Alpha);
    }

    /// <summary>
    /// Clamps only lightness, to 0..100, and leaves a and b untouched, so L 130 becomes 100 and L
    /// -5 becomes 0. A new instance is returned each time.
    /// </summary>
    public override IColour Normalise()
    {
      double l = Math.Min(Math.Max(L, 0), 100);
      return new LabColour(l, A, B, Alpha);
    }
  }
}
