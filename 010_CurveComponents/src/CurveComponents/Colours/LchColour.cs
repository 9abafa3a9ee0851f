/*
 * CIE LCh colour, the polar form of Lab, with readonly components stored unclipped. Every outward
 * conversion first turns chroma and hue into Lab a and b with LchToLab, then goes on to XYZ and
 * RGB as needed. A GDI colour takes the opposite route through a LabColour. It is never reported
 * as high dynamic range.
 */
using System;
using System.Linq;
using System.Drawing;

namespace CurveComponents.Colours
{
  public class LchColour : Colour
  {
    private readonly double _l;
    private readonly double _c;
    private readonly double _h;

    public LchColour(Color color) : base(color.A * ByteFactor)
    {
      // Reuses LabColour's RGB to XYZ to Lab path, so both types convert a GDI colour the same
      // way.
      var lab = new LabColour(color);
      double c, h;
      LabToLch(lab.L, lab.A, lab.B, out c, out h);
      // Lightness is shared by Lab and LCh, so it is copied across directly.
      _l = lab.L;
      _c = c;
      _h = h;
    }
    public LchColour(double l, double c, double h) : this(l, c, h, 1f){}

    public LchColour(double l, double c, double h,
      double alpha) : base(alpha)
    {
      _l = l;
      _c = c;
      _h = h;
    }

    public override ColourSpace Space
    {
      get { return ColourSpace.CieLch; }
    }

    public override bool HighDynamicRange
    {
      get { return false; }
    }

    public double L
    {
      get { return _l; }
    }

    public double C
    {
      get { return _c; }
    }

    public double H
    {
      get { return _h; }
    }

    public override RgbColour ToRgbColour()
    {
      double a, b;
      LchToLab(L, C, H, out a, out b);
      double x, y, z;
      LabToXyz(L, a, b, out x, out y, out z);
      double r, g, bb;
      XyzToRgb(x, y, z, out r, out g, out bb);
      return new RgbColour(r, g, bb, Alpha);
    }

    public LabColour ToLabColour()
    {
      double a, b;
      LchToLab(L, C, H, out a, out b);
      return new LabColour(L, a, b, Alpha);
    }

    public XyzColour ToXyzColour()
    {
      double a, b;
      LchToLab(L, C, H, out a, out b);
      double x, y, z;
      LabToXyz(L, a, b, out x, out y, out z);
      return new XyzColour(x, y, z, Alpha);
    }

    /// <summary>
    /// Same clamp as LabColour: only lightness, to 0..100, with chroma, hue and alpha kept.
    /// </summary>
    public override IColour Normalise()
    {
      double l = Math.Min(Math.Max(L, 0), 100);
      return new LchColour(l, C, H, Alpha);
    }
  }
}
