/*
 * Colour stored as one luminance value per integer wavelength band, where index i stands for
 * MinWavelength plus i and the array is Wavelengths long. A spectrum is built from a cosine-shaped
 * peak, by linear interpolation of a sampled curve, or by adding and subtracting other spectra.
 * ToRgbColour sums the base class's per-wavelength RGB, weighted by luminance. Curve turns the
 * bands into a polyline, and AddToRhino draws that polyline inside a labelled frame.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using Rhino;
using Rhino.Collections;
using Rhino.DocObjects;
using Rhino.Geometry;

namespace CurveComponents.Colours
{
  public class SpectralColour : Colour
  {
    /// <summary>
    /// Each instance owns its array; every constructor either allocates it or checks its length
    /// against Wavelengths.
    /// </summary>
    private readonly double[] _luminance;

    public SpectralColour() : base(1.0)
    {
      // Resizing a null array allocates a zeroed one, so a default spectrum is black with alpha 1.
      Array.Resize(ref _luminance, Wavelengths);
    }

    private SpectralColour(double[] spectrum, double alpha) : base(alpha)
    {
      if (spectrum == null) throw new ArgumentNullException("spectrum");
      if (spectrum.Length != Wavelengths)
        throw new ArgumentException("spectrum must contain exactly " + Wavelengths 
          + " wavelength luminance values.");
      // Cloned so the caller's array, such as the sums built in the operators, is not shared with
      // the new colour.
      _luminance = (double[])spectrum.Clone();
    }

    public SpectralColour(Wavelength wavelength, int spread, double luminance) :
      this()
    {
      for (int i = 0; i < Wavelengths; i++)
      {
        int currentW = MinWavelength + i;
        // Bands below the window are skipped. Because currentW only rises, the first band above
        // the window ends the constructor.
        if (currentW < (int)wavelength - spread) continue;
        if (currentW > (int)wavelength + spread) return;

        // Spread is the divisor here; a spread of zero leaves only the peak sample, at full luminance.
        double x = spread == 0 ? 0.0 : Math.PI * Math.Abs((int)wavelength - currentW) / spread;
        // Cosine falloff from 1 at the peak to 0 at the window edge: peak 550, spread 20 and
        // luminance 0.25 give 0.125 at 560 and 0 at 570.
        double spreadScale = 0.5 * Math.Cos(x) + 0.5;
        _luminance[i] = luminance * spreadScale;
      }
    }

    public SpectralColour(IEnumerable<Wavelength> wavelengths,
                          IEnumerable<double> luminances) : this()
    {
      var curveW = wavelengths.ToArray();
      var curveL = luminances.ToArray();
      if (curveW.Length != curveL.Length)
        throw new ArgumentException("wavelengths and luminances must have the same length.");

      // Sorts the wavelengths ascending and moves each luminance along with its wavelength, so the
      // segment search can scan in order.
      Array.Sort(curveW, curveL);

      for (int i = 0; i < _luminance.Length; i++)
      {
        int index0, index1;
        double tween;
        Wavelength actualwavelength = (Wavelength)(i + MinWavelength);
        bool intersection = FindSpectralCurveIntersection(curveW,
          actualwavelength, out index0, out index1, out tween);

        // Bands outside the sampled range keep zero luminance.
        if (!intersection) continue;

        double luminanceW = curveL[index0];
        double luminanceW1 = curveL[index1];
        // Linear interpolation: samples of 0.2 at 500 and 0.6 at 600 give 0.4 at 550.
        _luminance[i] = luminanceW +
          tween * (luminanceW1 - luminanceW);
      }
    }

    /// <summary>
    /// Scans adjacent pairs for the first segment that spans w, endpoints included, and returns w's
    /// fractional position in it. Fewer than two samples, or a w outside the curve, give false with
    /// both indices -1.
    /// </summary>
    private static bool FindSpectralCurveIntersection(
      Wavelength[] curveW, Wavelength w,
      out int index0, out int index1, out double parameter)
    {
      for (index0 = 0; index0 < curveW.Length - 1; index0++)
      {
        index1 = index0 + 1;
        Wavelength wavelength0 = curveW[index0];
        Wavelength wavelength1 = curveW[index1];

        if ((int)wavelength1 < (int)w) continue;
        // With sorted input, once a segment starts beyond w no later segment can contain it.
        if ((int)wavelength0 > (int)w) break;

        parameter = (double)((int)w - (int)wavelength0) / ((int)wavelength1 - (int)wavelength0);
        return true;
      }

      index0 = -1;
      index1 = -1;
      parameter = 0f;
      return false;
    }

    public static SpectralColour operator +(SpectralColour c1, SpectralColour c2)
    {
      if (c1 == null) throw new ArgumentNullException("c1");
      if (c2 == null) throw new ArgumentNullException("c2");

      double[] sum = null;
      Array.Resize(ref sum, Wavelengths);
      // Both spectra hold Wavelengths bands, so iterating over c1's length covers c2 as well;
      // alpha becomes the mean.
      for (int i = 0; i < c1._luminance.Length; i++)
      {
        sum[i] = c1._luminance[i] + c2._luminance[i];
      }
      return new SpectralColour(sum, 0.5 * (c1.Alpha + c2.Alpha));
    }

    public static SpectralColour operator -(SpectralColour c1, SpectralColour c2)
    {
      if (c1 == null) throw new ArgumentNullException("c1");
      if (c2 == null) throw new ArgumentNullException("c2");

      double[] difference = null;
      Array.Resize(ref difference, Wavelengths);
      for (int i = 0; i < c1._luminance.Length; i++)
      {
        // Negative differences are kept here; Normalise can clip them later.
        difference[i] = c1._luminance[i] - c2._luminance[i];
      }
      return new SpectralColour(difference, 0.5 * (c1.Alpha + c2.Alpha));
    }

    public static int BandIndex(Wavelength wavelength)
    {
      // A wavelength that IsVisible rejects has no band and gives -1.
      if (!wavelength.IsVisible) return -1;
      return (int)wavelength - MinWavelength;
    }

    public double Luminance(int index)
    {
      return _luminance[index];
    }

    public double TotalLuminance()
    {
      double sum = 0f;
      foreach (var v in _luminance) sum += v;
      return sum;
    }

    /// <summary>
    /// Draws a rectangular frame, vertical grid lines every 10 nm from MinWavelength, text dots for
    /// wavelength labels, and the luminance polyline. x is measured from MinWavelength so it lines
    /// up with Curve's band index.
    /// </summary>
    public void AddToRhino(RhinoDoc doc)
    {
      var boundary = new Rectangle3d(Plane.WorldXY,
        new Interval(0.0, 371.0), new Interval(0.0, 100.0));
      doc.Objects.AddPolyline(boundary.ToPolyline());

      // Add grid lines
      for (int i = MinWavelength; i <= MaxWavelength; i += 10)
      {
        doc.Objects.AddLine(
          new Point3d(i - MinWavelength, 0.0, 0.0),
          new Point3d(i - MinWavelength, 100.0, 0.0));
      }

      // Counting from 0 in steps of 20 puts labels on multiples of 20 even when MinWavelength is
      // not one; values below MinWavelength are skipped.
      for (int i = 0; i <= MaxWavelength; i += 20)
      {
        if (i < MinWavelength) continue;
        doc.Objects.AddTextDot(i + "nm",
          new Point3d(i - MinWavelength, 0.0, 0.0));
      }

      doc.Objects.AddPolyline(Curve());
    }

    public Polyline Curve()
    {
      var curve = new Polyline();
      for (int i = 0; i < Wavelengths; i++)
      {
        // Luminance 1 maps to height 100, the top of the frame.
        double y = _luminance[i] * 100;
        curve.Add(i, y, 0);
      }
      return curve;
    }

    public override ColourSpace Space
    {
      get { return ColourSpace.Spectral; }
    }

    public override bool HighDynamicRange
    {
      // A spectrum counts as high dynamic range once its total luminance exceeds 1.
      get { return TotalLuminance() > 1.0f; }
    }

    public override RgbColour ToRgbColour()
    {
      double r = 0;
      double g = 0;
      double b = 0;

      for (int i = 0; i < Wavelengths; i++)
      {
        // Non-positive bands are skipped, so negative luminance never subtracts from the result.
        if (_luminance[i] <= 0) continue;

        double dr, dg, db;
        WavelengthToRgb((Wavelength)(i + MinWavelength), out dr, out dg, out db);

        r += _luminance[i] * dr;
        g += _luminance[i] * dg;
        b += _luminance[i] * db;
      }
      return new RgbColour(r, g, b, Alpha);
    }

    public override IColour Normalise()
    {
      return Normalise(true, true);
    }

    /// <summary>
    /// Works on a copy, so this colour is unchanged. Clipping runs before the total is summed, so
    /// negative bands cannot lower it. A total of 2 scales every band by 0.5, and a total at or
    /// below 1 is left alone.
    /// </summary>
    public IColour Normalise(bool clipNegativeLuminance,
      bool scaleTotalLuminance)
    {
      var spectrum = (double[])_luminance.Clone();
      if (clipNegativeLuminance)
        for (int i = 0; i < spectrum.Length; i++)
        {
          if (spectrum[i] < 0)
            spectrum[i] = 0;
        }

      if (scaleTotalLuminance)
      {
        double sumLuminance = 0;
        foreach (var s in spectrum) sumLuminance += s;
        if (sumLuminance > 1.0f)
        {
          double inv = 1f / sumLuminance;
          for (int i = 0; i < spectrum.Length; i++)
            spectrum[i] *= inv;
        }
      }
      return new SpectralColour(spectrum, Alpha);
    }
  }
}
