/*
 * Models a colour as an abstract base that keeps an alpha level clipped to [0, 1] and leaves the
 * colour space, the dynamic range flag and the conversion to RGB to subclasses. ToGdiColor joins
 * these pieces: it asks the subclass for its RGB form, normalises that, and hands off to the RGB
 * colour's own GDI conversion. The internal static helpers convert three or four double ordinates
 * between RGB, HSV, CMYK, XYZ, CIE L*a*b* and LCh through out and ref parameters, so callers can
 * chain them, for example RGB to XYZ to Lab to LCh. The only shared state is three static spectral
 * tables, built once under a lock on the first in-range wavelength lookup.
 */
namespace CurveComponents.Colours
{
    using System;

    using Rhino;

    /// <summary>
    /// Describes a colour as it might be captured by a camera.
    /// </summary>
    public abstract class Colour : IColour
    {
        /// <summary>
        /// Multiplier that maps a byte channel in [0, 255] onto [0, 1]; for example 128 *
        /// ByteFactor is about 0.502 and 255 * ByteFactor is 1.
        /// </summary>
        internal const double ByteFactor = 1d / 255d;
        /// <summary>
        /// X, Y and Z extents used to scale XYZ ordinates. RgbToXyz maps RGB white (1, 1, 1) to
        /// about (95.05, 100, 108.9), which matches these three values. XyzToLab divides by them to
        /// bring that white to (1, 1, 1), and LabToXyz multiplies by them to undo it. YRange alone
        /// also sets the grey scale used by RgbToXyz and XyzToRgb.
        /// </summary>
        internal const double XRange = 95.047d;
        internal const double YRange = 100d;
        internal const double ZRange = 108.883d;
        /// <summary>
        /// Reciprocals of the three extents, so XyzToLab can multiply rather than divide. They are
        /// computed from the extents, so changing an extent changes its factor with it.
        /// </summary>
        internal const double XFactor = 1d / XRange;
        internal const double YFactor = 1d / YRange;
        internal const double ZFactor = 1d / ZRange;
        /// <summary>
        /// Inclusive bounds of the wavelengths that the spectral tables cover; WavelengthToRgb
        /// returns black for anything outside them.
        /// </summary>
        internal const int MinWavelength = 380;
        internal const int MaxWavelength = 750;
        /// <summary>
        /// Length of each spectral table: one entry per integer wavelength from MinWavelength to
        /// MaxWavelength inclusive, 750 - 380 + 1 = 371. Changing either bound without changing
        /// this count and extending all three tables would make WavelengthToRgb read past the end
        /// of the arrays.
        /// </summary>
        internal const int Wavelengths = 371;

        /// <summary>
        /// Alpha level in [0, 1].
        /// </summary>
        readonly double _alpha;

        /// <summary>
        /// Red ratio of colour mixture that maximises spectral response over a wavelength band.
        /// </summary>
        static double[] _spectralR;

        /// <summary>
        /// Green ratio of colour mixture that maximises spectral response over a wavelength band.
        /// </summary>
        static double[] _spectralG;

        /// <summary>
        /// Blue ratio of colour mixture that maximises spectral response over a wavelength band.
        /// </summary>
        static double[] _spectralB;
        /// <summary>
        /// Lock object that CreateSpectralCurves takes while it sizes and fills _spectralR,
        /// _spectralG and _spectralB. Those three static arrays stay null until the first in-range
        /// call to WavelengthToRgb, and after that every instance and thread reads the same arrays.
        /// </summary>
        static readonly object _mutex = new object();

        /// <summary>
        /// Gets the colour space.
        /// </summary>
        public abstract ColourSpace Space { get; }

        /// <summary>
        /// Gets a value indicating whether or not this is a high dynamic range colour space.
        /// </summary>
        public abstract bool HighDynamicRange { get; }

        /// <summary>
        /// Generates a colour expressed in the RGB colour space.
        /// </summary>
        /// <returns></returns>
        public abstract RgbColour ToRgbColour();

        /// <summary>
        /// Initializes a new instance of the <see cref="Colour"/> class.
        /// </summary>
        /// <param name="alpha">The alpha level.</param>
        protected Colour(double alpha)
        {
            // Alpha is clipped once here and the field is readonly, so Alpha and AlphaInteger can
            // rely on it lying in [0, 1]. For example 1.7 is stored as 1 and -0.2 as 0. A NaN
            // input passes through Clip0To1 unchanged, because both of its comparisons are false
            // for NaN.
            _alpha = Clip0To1(alpha);
        }

        /// <summary>
        /// Clip the input number to [0, 1].
        /// </summary>
        /// <param name="number">The input number.</param>
        /// <returns>The clipped number.</returns>
        protected static double Clip0To1(double number)
        {
            // The tests use <= and >=, so the bounds themselves and anything beyond them return
            // the exact constants 0 and 1. Negative and positive infinity clip to 0 and 1, while
            // NaN fails both tests and reaches the final return unchanged.
            if (number <= 0d)
            {
                return 0d;
            }

            if (number >= 1d)
            {
                return 1d;
            }

            // Only values strictly between 0 and 1 reach this return, and they are returned as
            // they are, with no rounding.
            return number;
        }

        /// <summary>
        /// Clip the input number to [0, 255].
        /// </summary>
        /// <param name="number">The input number.</param>
        /// <returns>The clipped number.</returns>
        protected static double Clip0To255(double number)
        {
            // Same scheme as Clip0To1 but with 255 as the top, for channel values on the byte
            // scale that are still doubles. For example 300.4 returns 255, -7 returns 0, and 12.6
            // stays 12.6 because no rounding is done.
            if (number <= 0d)
            {
                return 0d;
            }

            if (number >= 255d)
            {
                return 255d;
            }

            return number;
        }

        /// <summary>
        /// Clip the input number to [0, ∞).
        /// </summary>
        /// <param name="number">The input number.</param>
        /// <returns>The clipped number.</returns>
        protected static double Clip0ToInfinity(double number)
        {
            // Only the lower bound is enforced, so values above any fixed maximum pass through: -3
            // becomes 0 and 1e6 is returned as it is. NaN is returned unchanged, as in the other
            // clipping methods.
            if (number <= 0d)
            {
                return 0d;
            }

            return number;
        }

        /// <summary>
        /// Clip the input number to [0, 255].
        /// </summary>
        /// <param name="number">The input number.</param>
        /// <returns>The clipped number.</returns>
        protected static byte Clip0To255(int number)
        {
            // Integer overload returning a byte. Values from 1 to 254 are cast straight to byte;
            // the two tests stop the cast from wrapping, since in an unchecked context 256 cast to
            // byte would give 0 and -1 would give 255.
            if (number <= 0)
            {
                return 0;
            }

            if (number >= 255)
            {
                return 255;
            }

            return (byte)number;
        }

        /// <summary>
        /// Gets the alpha level.
        /// </summary>
        public double Alpha
        {
            get
            {
                return _alpha;
            }
        }

        /// <summary>
        /// Gets the alpha level as an integer in [0, 255].
        /// </summary>
        public int AlphaInteger
        {
            get
            {
                // Scales alpha to [0, 255]. Rounding happens only at the two ends: anything from
                // 254.5 up becomes 255 and anything below 0.5 becomes 0. For example alpha 0.999
                // gives 254.745 and so 255, alpha 0.998 gives 254.49 and so 254, and alpha 0.001
                // gives 0.255 and so 0.
                double alpha = (_alpha * 255d);
                if (alpha >= 254.5)
                {
                    return 255;
                }

                if (alpha < 0.5)
                {
                    return 0;
                }

                // Between the two end tests the cast truncates toward zero instead of rounding, so
                // alpha 0.5 gives 127.5 and returns 127. Because the value here is at least 0.5
                // and below 254.5, the result lies in 0 to 254.
                return (int)alpha;
            }
        }

        /// <summary>
        /// Converts the colour to an RGB colour.
        /// </summary>
        /// <returns>RGB colour.</returns>
        public virtual System.Drawing.Color ToGdiColor()
        {
            // ToRgbColour is supplied by the subclass. The result is held as an IColour so that
            // the Normalise and ToGdiColor called on it are those the RGB object provides through
            // the interface.
            IColour rgb = this.ToRgbColour() as IColour;
            // Normalisation runs before the GDI conversion. Under the base Normalise below, a
            // colour with HighDynamicRange false comes back as the same instance, and one with
            // HighDynamicRange true must provide its own Normalise or this call throws
            // NotSupportedException.
            rgb = rgb.Normalise();

            // The channel mapping to a GDI colour is decided by the normalised RGB object's own
            // ToGdiColor, not by this class.
            return rgb.ToGdiColor();
        }

        /// <summary>
        /// Returns the normalised colour.
        /// </summary>
        /// <returns>Normalised colour.</returns>
        public virtual IColour Normalise()
        {
            // For a colour that reports HighDynamicRange false, normalising changes nothing and
            // the same instance is returned rather than a copy, so callers cannot treat the result
            // as a separate object.
            if (!HighDynamicRange)
            {
                return this;
            }

            // High dynamic range subclasses are expected to override this method; reaching the
            // base version with HighDynamicRange true throws, and ToGdiColor propagates that
            // exception.
            throw new NotSupportedException("High dynamic range colours must provide their own normalisation.");
        }

        /// <summary>
        /// Returns a normalised colour, where the ordinates of the colour are scaled to [0, 1].
        /// </summary>
        internal static void Normalise(ref double a, ref double b, ref double c)
        {
            // Scales the three values by the reciprocal of their largest, so the largest becomes
            // exactly 1 and the ratios between them are kept. For example (2, 1, 0.5) becomes (1,
            // 0.5, 0.25), and (0.5, 0.25, 0) becomes (1, 0.5, 0), so values whose largest is below
            // 1 are scaled up as well as down.
            double max = Math.Max(Math.Max(a, b), c);
            // A largest value below 1e-64 covers black, near-black and all-negative input. Those
            // are set to zero rather than divided by a tiny number, which would overflow, or by a
            // negative one, which would flip every sign. A negative value next to a positive
            // largest value is scaled like the others and stays negative.
            if (max < 1e-64d)
            {
                a = 0d;
                b = 0d;
                c = 0d;
                return;
            }

            // The factor is positive and finite here because max is at least 1e-64, so one
            // division and three multiplications give the result.
            double factor = 1d / max;
            a *= factor;
            b *= factor;
            c *= factor;
        }

        /// <summary>
        /// Returns a normalised colour, where the ordinates of the colour are scaled to [0, 1].
        /// </summary>
        internal static void Normalise(ref double a, ref double b, ref double c, ref double d)
        {
            // Four-ordinate form with the same rules as the three-ordinate overload: the largest
            // of the four becomes 1 and a largest value below 1e-64 zeroes all four. For example
            // (0, 0.2, 0.4, 0.8) becomes (0, 0.25, 0.5, 1).
            double max = Math.Max(Math.Max(Math.Max(a, b), c), d);
            if (max < 1e-64d)
            {
                a = 0d;
                b = 0d;
                c = 0d;
                d = 0d;
                return;
            }

            double factor = 1d / max;
            a *= factor;
            b *= factor;
            c *= factor;
            d *= factor;
        }

        /// <summary>
        /// Convert a colour in the RGB colour space to one in the 'Hue Saturation
        /// Value' colour space.
        /// </summary>
        /// <param name="r">Red ordinate.</param>
        /// <param name="g">Green ordinate.</param>
        /// <param name="b">Blue ordinate.</param>
        /// <param name="h">Hue (set to <c>-1</c> if undefined).</param>
        /// <param name="s">Saturation.</param>
        /// <param name="v">Value.</param>
        internal static void RgbToHsv(double r, double g, double b, out double h, out double s, out double v)
        {
            // Value is taken from the raw inputs before any scaling, so an input above 1 such as
            // (2, 1, 0) returns v = 2, while hue and saturation are worked out from the normalised
            // channels.
            v = Math.Max(Math.Max(r, g), b);
            // Only inputs with a channel above 1 are normalised. Saturation and hue depend only on
            // the ratios between channels, so this does not change them; it only keeps the
            // intermediate values within [0, 1].
            if (v > 1d)
            {
                Normalise(ref r, ref g, ref b);
            }

            double min = Math.Min(Math.Min(r, g), b);
            double max = Math.Max(Math.Max(r, g), b);
            double sub = max - min;

            // Black, meaning a largest channel below 1e-64 and including all-negative input, has
            // no saturation and no hue. Hue is set to the sentinel -1, which callers must test for
            // before treating it as a fraction of the circle.
            if (max < 1e-64d)
            {
                s = 0d;
                h = -1d;
                return;
            }

            // Saturation is the spread between channels over the largest channel: (1, 0.5, 0)
            // gives 1, and (0.8, 0.6, 0.4) gives 0.4 / 0.8 = 0.5.
            s = sub / max;

            // Greys have zero spread, so saturation is 0 and hue is again the -1 sentinel;
            // returning here also avoids dividing by sub below.
            if (sub < 1e-64d)
            {
                h = -1d;
                return;
            }

            // Hue is first found in sixths of the circle: the dominant channel picks a sector
            // centre, 0 for red, 2 for green and 4 for blue, and the other two channels shift it
            // by up to one sector either way. Ties go to red first, then green, so (1, 1, 0) takes
            // this branch and gives (1 - 0) / 1 = 1, which becomes hue 1/6.
            if ((r >= g) && (r >= b))
            {
                h = (g - b) / sub;
            }
            else
            {
                if ((g >= r) && (g >= b))
                {
                    // Green dominant: the centre is 2, moved toward blue when blue exceeds red.
                    // For example (0, 1, 0.5) gives 2 + 0.5 = 2.5, which becomes hue 2.5 / 6,
                    // about 0.4167.
                    h = 2d + (b - r) / sub;
                }
                else
                {
                    // Blue dominant: the centre is 4, moved toward red when red exceeds green. For
                    // example (0.5, 0, 1) gives 4 + 0.5 = 4.5, which becomes hue 0.75.
                    h = 4d + (r - g) / sub;
                }
            }

            // Dividing by 6 maps the sectors onto [0, 1). Only the red branch can go negative,
            // down to just above -1/6 when blue exceeds green, so the loop adds 1 at most once.
            // For example (1, 0, 0.5) gives -0.5 / 6, about -0.0833, which becomes about 0.9167.
            h /= 6d;
            while (h < 0d)
            {
                h += 1d;
            }
        }

        /// <summary>
        /// Convert a colour in the 'Hue Saturation' Value' colour space
        /// to one in the RGB colour space.
        /// </summary>
        /// <param name="h">Hue.</param>
        /// <param name="s">Saturation.</param>
        /// <param name="v">Value.</param>
        /// <param name="r">Red ordinate.</param>
        /// <param name="g">Green ordinate.</param>
        /// <param name="b">Blue ordinate.</param>
        internal static void HsvToRgb(double h, double s, double v, out double r, out double g, out double b)
        {
            // With no saturation the colour is a grey at level v and hue is ignored, so the -1 hue
            // sentinel from RgbToHsv is not used on this path when saturation is 0.
            if (s < 1e-64d)
            {
                r = v;
                g = v;
                b = v;
                return;
            }

            // Hue in [0, 1) is scaled to [0, 6); the integer part i picks one of six sectors and f
            // is the position within that sector. p is the lowest channel level, q the level
            // falling from v as f grows, and t the level rising toward v.
            h *= 6d;
            int i = (int)Math.Floor(h);
            double f = h - i;
            double p = v * (1d - s);
            double q = v * (1d - s * f);
            double t = v * (1d - s * (1d - f));

            // Each case places v, p and either q or t in the channels for its sector. For example
            // h = 0.25, s = 1, v = 1 gives i = 1, f = 0.5, p = 0 and q = 0.5, so case 1 returns
            // (0.5, 1, 0).
            switch (i)
            {
                case 0:
                    r = v;
                    g = t;
                    b = p;
                    break;

                case 1:
                    r = q;
                    g = v;
                    b = p;
                    break;

                case 2:
                    r = p;
                    g = v;
                    b = t;
                    break;

                case 3:
                    r = p;
                    g = q;
                    b = v;
                    break;

                case 4:
                    r = t;
                    g = p;
                    b = v;
                    break;

                // The default branch is taken for i = 5 and also for any i outside 0 to 4, such as
                // one from a negative hue or from a hue of 1 or more. Every branch assigns all
                // three outputs, which the out parameters require.
                default:
                    r = v;
                    g = p;
                    b = q;
                    break;
            }
        }

        /// <summary>
        /// Convert a colour in the Red-Green-Blue colour space to 'Cyan Magenta Yellow Black'.
        /// colour space.
        /// </summary>
        /// <param name="r">Red ordinate.</param>
        /// <param name="g">Green ordinate.</param>
        /// <param name="b">Blue ordinate.</param>
        /// <param name="c">Cyan ordinate.</param>
        /// <param name="m">Magenta ordinate.</param>
        /// <param name="y">Yellow ordinate.</param>
        /// <param name="k">Black ordinate.</param>
        internal static void RgbToCmyk(double r, double g, double b, out double c, out double m, out double y, out double k)
        {
            // The base CMY representation.
            c = Math.Max(1d - r, 0d);
            // Each ink is the complement of its channel, floored at 0 so a channel above 1 gives
            // no ink instead of negative ink. A channel below 0 is not floored and gives an ink
            // above 1.
            m = Math.Max(1d - g, 0d);
            y = Math.Max(1d - b, 0d);

            // Calculate the black ink ratio.
            k = Math.Min(Math.Min(c, m), y);

            // Pure black gives k = 1. c, m and y are zeroed here instead of being divided by 1 - k
            // = 0 below, so black comes out as (0, 0, 0, 1). The tolerance is so small that only
            // an exact k of 1 takes this path; 0.9999 still goes through the division.
            if (Math.Abs(k - 1d) < 1e-64d)
            {
                c = 0d;
                m = 0d;
                y = 0d;
                return;
            }

            // The shared black part k is removed from each ink and the remainder rescaled to the
            // range left after black. For example RGB (0.2, 0.4, 0.6) gives c, m, y = (0.8, 0.6,
            // 0.4) and k = 0.4, so the ratio is 1 / 0.6 and the result is c = 0.667, m = 0.333, y
            // = 0.
            double ratio = 1d / (1d - k);
            c = (c - k) * ratio;
            m = (m - k) * ratio;
            y = (y - k) * ratio;
        }

        /// <summary>
        /// Convert a colour in the 'Cyan Magenta Yellow Black' colour space to the RGB colour space.
        /// </summary>
        /// <param name="r">Red ordinate.</param>
        /// <param name="g">Green ordinate.</param>
        /// <param name="b">Blue ordinate.</param>
        /// <param name="c">Cyan ordinate.</param>
        /// <param name="m">Magenta ordinate.</param>
        /// <param name="y">Yellow ordinate.</param>
        /// <param name="k">Black ordinate.</param>
        internal static void CmykToRgb(double c, double m, double y, double k, out double r, out double g, out double b)
        {
            // Reverses RgbToCmyk: each ink is expanded back to its plain CMY level with c * (1 -
            // k) + k and then complemented. Continuing that example, c = 0.667, m = 0.333, y = 0,
            // k = 0.4 gives c = 0.8, m = 0.6, y = 0.4, and so r, g, b = (0.2, 0.4, 0.6).
            c = c * (1d - k) + k;
            m = m * (1d - k) + k;
            y = y * (1d - k) + k;

            // No clipping is done, so inks outside [0, 1] give channels outside [0, 1]. With k = 1
            // each expanded ink is 1, so the result is black whatever c, m and y are.
            r = 1d - c;
            g = 1d - m;
            b = 1d - y;
        }

        /// <summary>
        /// Converts a colour expressed in the RGB colour space to one expressed
        /// in the XYZ colour space.
        /// </summary>
        /// <param name="r">The red ordinate.</param>
        /// <param name="g">The green ordinate.</param>
        /// <param name="b">The blue ordinate.</param>
        /// <param name="x">The x ordinate.</param>
        /// <param name="y">The y ordinate.</param>
        /// <param name="z">The z ordinate.</param>
        internal static void RgbToXyz(double r, double g, double b, out double x, out double y, out double z)
        {
            // Gamma correction.
            if (r > 0.04045)
            {
                // Channels above 0.04045 are linearised with the power curve and those at or below
                // it with a straight division by 12.92; the two pieces meet close to the
                // threshold. For example r = 0.5 gives (0.555 / 1.055)^2.4, about 0.214, while r =
                // 0.02 gives about 0.00155.
                r = Math.Pow((r + 0.055d) / 1.055d, 2.4d);
            }
            else
            {
                r /= 12.92d;
            }

            // Green and blue go through the same piecewise curve as red, with the same threshold
            // and constants.
            if (g > 0.04045)
            {
                g = Math.Pow((g + 0.055d) / 1.055d, 2.4d);
            }
            else
            {
                g /= 12.92d;
            }

            if (b > 0.04045)
            {
                b = Math.Pow((b + 0.055d) / 1.055d, 2.4d);
            }
            else
            {
                b /= 12.92d;
            }

            // Scale to an arbitrary grey range.
            r *= YRange;
            g *= YRange;
            b *= YRange;

            // Observed by 2 degree observer using D65 illuminant.
            x = r * 0.4124d + g * 0.3576d + b * 0.1805d;
            // The three rows form the linear RGB to XYZ matrix. The Y row sums to 1, so linear
            // white (1, 1, 1), already scaled by YRange, gives Y = 100, with X about 95.05 and Z
            // about 108.9, matching XRange, YRange and ZRange. A linear grey g gives the same
            // three values scaled by g.
            y = r * 0.2126d + g * 0.7152d + b * 0.0722d;
            z = r * 0.0193d + g * 0.1192d + b * 0.9505d;
        }

        /// <summary>
        /// Converts a colour expressed in the XYZ colour space to one expressed in
        /// the RGB colour space.
        /// </summary>
        /// <param name="x">The x ordinate.</param>
        /// <param name="y">The y ordinate.</param>
        /// <param name="z">The z ordinate.</param>
        /// <param name="r">The red ordinate.</param>
        /// <param name="g">The green ordinate.</param>
        /// <param name="b">The blue ordinate.</param>
        internal static void XyzToRgb(double x, double y, double z, out double r, out double g, out double b)
        {
            // Normalise to an arbitrary grey range.
            x /= YRange;
            // All three ordinates are divided by YRange, not by their own extents, which undoes
            // the single scale applied in RgbToXyz; Y = 100 maps back to 1.
            y /= YRange;
            z /= YRange;

            // Observed by 2 degree observer using D65 illuminant.
            r = x *  3.2406d + y * -1.5372d + z * -0.4986d;
            // These rows invert the matrix in RgbToXyz. The results are linear and can fall below
            // 0 or above 1 for XYZ values outside the RGB gamut; nothing in this method clips
            // them.
            g = x * -0.9689d + y *  1.8758d + z *  0.0415d;
            b = x *  0.0557d + y * -0.2040d + z *  1.0570d;

            // Gamma correction.
            if (r > 0.0031308)
            {
                // Inverse of the curve in RgbToXyz: the 1 / 2.4 power above 0.0031308 and a 12.92
                // slope at or below it, so a linear 0.214 returns to about 0.5. A negative linear
                // value takes the slope branch and stays negative instead of reaching Math.Pow,
                // which returns NaN for a negative base with a fractional exponent.
                r = 1.055d * Math.Pow(r, 1d / 2.4d) - 0.055d;
            }
            else
            {
                r *= 12.92d;
            }

            // Green and blue follow the same piecewise curve and threshold as red.
            if (g > 0.0031308)
            {
                g = 1.055d * Math.Pow(g, 1d / 2.4d) - 0.055d;
            }
            else
            {
                g *= 12.92d;
            }

            if (b > 0.0031308)
            {
                b = 1.055d * Math.Pow(b, 1d / 2.4d) - 0.055d;
            }
            else
            {
                b *= 12.92d;
            }
        }

        /// <summary>
        /// Converts a colour expressed in the XYZ colour space to the
        /// equivalent colour expressed in the Cie L*a*b* colour space.
        /// </summary>
        /// <param name="x">The x ordinate.</param>
        /// <param name="y">The y ordinate.</param>
        /// <param name="z">The z ordinate.</param>
        /// <param name="l">The l ordinate.</param>
        /// <param name="a">The a ordinate.</param>
        /// <param name="b">The b ordinate.</param>
        internal static void XyzToLab(double x, double y, double z, out double l, out double a, out double b)
        {
            // Normalise.
            x *= XFactor;
            // After these three multiplications the reference white (XRange, YRange, ZRange)
            // becomes (1, 1, 1), which the threshold tests and the L formula below assume.
            y *= YFactor;
            z *= ZFactor;

            if (x > 0.008856d)
            {
                x = Math.Pow(x, 1d / 3d);
            }
            else
            {
                x = (7.787d * x) + (16d / 116d);
            }

            if (y > 0.008856d)
            {
                y = Math.Pow(y, 1d / 3d);
            }
            else
            {
                y = (7.787d * y) + (16d / 116d);
            }

            if (z > 0.008856d)
            {
                z = Math.Pow(z, 1d / 3d);
            }
            else
            {
                z = (7.787d * z) + (16d / 116d);
            }

            // L runs from 0 for black to 100 for the reference white, and a and b are scaled
            // differences of the companded values, both 0 for any XYZ in the white's proportions.
            // Black companded to 16 / 116 on every axis gives L = 0, and y = 0.5 companded to
            // 0.7937 gives L = 116 * 0.7937 - 16, about 76.07.
            l = (116d * y) - 16d;
            a = 500d * (x - y);
            b = 200d * (y - z);
        }

        /// <summary>
        /// Reverses XyzToLab: L gives the companded Y, and a and b give the companded X and Z as
        /// offsets from it; each is then un-companded and rescaled by the extents. For example L =
        /// 100, a = 0, b = 0 gives y = x = z = 1, and so the reference white (95.047, 100,
        /// 108.883).
        /// </summary>
        internal static void LabToXyz(double l, double a, double b, out double x, out double y, out double z)
        {
            y = (l + 16d) / 116d;
            x = a / 500d + y;
            z = y - b / 200d;

            // The cubes are taken up front so each axis can test its own cube against 0.008856,
            // the threshold XyzToLab applies to the linear ratio; at or below it the straight-line
            // segment is inverted instead of cubing.
            double y3 = y * y * y;
            double x3 = x * x * x;
            double z3 = z * z * z;

            if (y3 > 0.008856)
            {
                y = y3;
            }
            else
            {
                // Inverse of 7.787 t + 16 / 116. For L = 0, y is 16 / 116, its cube is about
                // 0.0026, which is below the threshold, so this line gives y = 0.
                y = (y - 16d / 116d) / 7.787d;
            }

            // X uses the same test and inverse as Y; a large negative a can push x below 16 / 116,
            // and the linear inverse then gives a negative X.
            if (x3 > 0.008856)
            {
                x = x3;
            }
            else
            {
                x = (x - 16d / 116d) / 7.787d;
            }

            // Z likewise; a large positive b lowers z and can give a negative Z through the linear
            // inverse.
            if (z3 > 0.008856)
            {
                z = z3;
            }
            else
            {
                z = (z - 16d / 116d) / 7.787d;
            }

            // Undo normalisation.
            x *= XRange;
            y *= YRange;
            z *= ZRange;
        }

        /// <summary>
        /// Converts a colour expressed in the CIE L*a*b* colour space to the equivalent colour
        /// expressed in the LCh* colour space.
        /// </summary>
        /// <param name="l">The l ordinate.</param>
        /// <param name="a">The a ordinate.</param>
        /// <param name="b">The b ordinate.</param>
        /// <param name="c">The c ordinate.</param>
        /// <param name="h">The h ordinate.</param>
        internal static void LabToLch(double l, double a, double b, out double c, out double h)
        {
            // Atan2 gives the angle of (a, b) in radians between -π and π, which is then converted
            // to degrees in (0, 360]. Positive angles map directly, and zero or negative angles
            // are measured back from 360. For example a = 0, b = -10 gives -90 degrees and so 270,
            // and a = 10, b = 0 gives 360 rather than 0.
            h = Math.Atan2(b, a);
            if (h > 0d)
            {
                h = h / Math.PI * 180d;
            }
            else
            {
                // For a negative angle this equals 360 plus the angle in degrees; -45 degrees
                // becomes 315.
                h = 360d - Math.Abs(h) / Math.PI * 180d;
            }

            // Chroma is the distance from the neutral axis in the a-b plane; a = 3, b = 4 gives 5,
            // and any neutral with a = b = 0 gives 0.
            c = Math.Sqrt(a * a + b * b);
        }

        /// <summary>
        /// Converts colour expressed in the LCh* colour space to the equivalent colour
        /// expressed in the CIE L*a*b* colour space.
        /// </summary>
        /// <param name="l">The l ordinate.</param>
        /// <param name="c">The c ordinate.</param>
        /// <param name="h">The h ordinate.</param>
        /// <param name="a">The a ordinate.</param>
        /// <param name="b">The b ordinate.</param>
        internal static void LchToLab(double l, double c, double h, out double a, out double b)
        {
            // Inverse of LabToLch: h is in degrees and is converted with RhinoMath.ToRadians
            // before the cosine and sine, so h = 90, c = 10 gives a of about 0 and b = 10. Angles
            // of 360 or more, or negative ones, give the same result as their equivalent in [0,
            // 360) because cosine and sine are periodic.
            a = Math.Cos(RhinoMath.ToRadians(h)) * c;
            b = Math.Sin(RhinoMath.ToRadians(h)) * c;
        }

        /// <summary>
        /// Determine whether or not the wavelength is in the  given  range.
        /// </summary>
        /// <param name="wavelength">The input wavelength.</param>
        /// <param name="limit0">Lower limit.</param>
        /// <param name="limit1">Upper limit.</param>
        /// <returns>True or False.</returns>
        internal static bool InRange(Wavelength wavelength, int limit0, int limit1)
        {
            // The wavelength is compared as its integer value and both limits are inclusive: with
            // limits 380 and 750, 380 and 750 return true while 379 and 751 return false. If
            // limit0 is greater than limit1, no wavelength passes both tests.
            if ((int)wavelength < limit0)
            {
                return false;
            }

            if ((int)wavelength > limit1)
            {
                return false;
            }

            return true;
        }

        /// <summary>
        /// Converts a wavelength to a colour expressed in the RGB colour space.
        /// </summary>
        /// <param name="w">The wavelength.</param>
        /// <param name="r">The red ordinate.</param>
        /// <param name="g">The green ordinate.</param>
        /// <param name="b">The blue ordinate.</param>
        internal static void WavelengthToRgb(Wavelength w, out double r, out double g, out double b)
        {
            // The outputs start at black, so each early return below yields (0, 0, 0) for a
            // wavelength outside the tables.
            r = 0d;
            g = 0d;
            b = 0d;

            // These bounds match the table size: 380 maps to index 0 and 750 to index 370, the
            // last of the 371 entries, so no index outside the arrays is computed.
            if ((int)w < MinWavelength)
            {
                return;
            }

            if ((int)w > MaxWavelength)
            {
                return;
            }

            // The tables are built lazily on the first in-range call; afterwards the null test
            // skips the build. CreateSpectralCurves sizes and fills all three arrays together, so
            // testing _spectralR alone stands for all three.
            if (_spectralR == null)
            {
                CreateSpectralCurves();
            }

            // Converts the wavelength to a table offset, for example 550 gives 170. All three
            // channels are read at the same index so together they describe one colour.
            int index = (int)w - MinWavelength;

            r = _spectralR[index];
            g = _spectralG[index];
            b = _spectralB[index];
        }

        /// <summary>
        /// Creates the spectral power distribution curves.
        /// </summary>
        private static void CreateSpectralCurves()
        {
            // Sizing and filling happen under _mutex so two callers cannot interleave their
            // writes. Array.Resize on a null field allocates a new array of Wavelengths elements
            // and stores it in the field; if the field already holds an array of that length it is
            // kept, and the writes below store the same values again.
            lock (_mutex)
            {
                Array.Resize(ref _spectralR, Wavelengths);
                Array.Resize(ref _spectralG, Wavelengths);
                Array.Resize(ref _spectralB, Wavelengths);

#pragma warning disable SA1512 // Single-line comments must not be followed by blank line

                // The values in these curves are scaled in [0, 1].
                _spectralR[0] = 0.011765d;
                // Entry i of each table belongs to wavelength MinWavelength + i, so index 1 here
                // is 381 and the last index, 370, is 750. Every index from 0 to 370 is assigned,
                // which WavelengthToRgb needs because it reads any of them.
                _spectralR[1] = 0.010446d;
                _spectralR[2] = 0.009347d;
                _spectralR[3] = 0.008590d;
                _spectralR[4] = 0.008174d;
                _spectralR[5] = 0.008029d;
                _spectralR[6] = 0.008098d;
                _spectralR[7] = 0.008370d;
                _spectralR[8] = 0.008854d;
                _spectralR[9] = 0.009540d;
                _spectralR[10] = 0.010381d;
                _spectralR[11] = 0.011318d;
                _spectralR[12] = 0.012322d;
                _spectralR[13] = 0.013403d;
                _spectralR[14] = 0.014588d;
                _spectralR[15] = 0.015894d;
                _spectralR[16] = 0.017320d;
                _spectralR[17] = 0.018839d;
                _spectralR[18] = 0.020405d;
                _spectralR[19] = 0.021978d;
                _spectralR[20] = 0.023553d;
                _spectralR[21] = 0.025173d;
                _spectralR[22] = 0.026910d;
                _spectralR[23] = 0.028845d;
                _spectralR[24] = 0.031052d;
                _spectralR[25] = 0.033587d;
                _spectralR[26] = 0.036460d;
                _spectralR[27] = 0.039616d;
                _spectralR[28] = 0.042953d;
                _spectralR[29] = 0.046384d;
                _spectralR[30] = 0.049906d;
                _spectralR[31] = 0.053593d;
                _spectralR[32] = 0.057529d;
                _spectralR[33] = 0.061732d;
                _spectralR[34] = 0.066156d;
                _spectralR[35] = 0.070756d;
                _spectralR[36] = 0.075543d;
                _spectralR[37] = 0.080569d;
                _spectralR[38] = 0.085855d;
                _spectralR[39] = 0.091358d;
                _spectralR[40] = 0.096975d;
                _spectralR[41] = 0.102589d;
                _spectralR[42] = 0.108107d;
                _spectralR[43] = 0.113476d;
                _spectralR[44] = 0.118660d;
                _spectralR[45] = 0.123624d;
                _spectralR[46] = 0.128333d;
                _spectralR[47] = 0.132769d;
                _spectralR[48] = 0.136937d;
                _spectralR[49] = 0.140844d;
                _spectralR[50] = 0.144472d;
                _spectralR[51] = 0.147773d;
                _spectralR[52] = 0.150704d;
                _spectralR[53] = 0.153255d;
                _spectralR[54] = 0.155458d;
                _spectralR[55] = 0.157357d;
                _spectralR[56] = 0.158972d;
                _spectralR[57] = 0.160274d;
                _spectralR[58] = 0.161169d;
                _spectralR[59] = 0.161511d;
                _spectralR[60] = 0.161136d;
                _spectralR[61] = 0.159910d;
                _spectralR[62] = 0.157748d;
                _spectralR[63] = 0.154600d;
                _spectralR[64] = 0.150429d;
                _spectralR[65] = 0.145223d;
                _spectralR[66] = 0.139022d;
                _spectralR[67] = 0.131936d;
                _spectralR[68] = 0.124138d;
                _spectralR[69] = 0.115840d;
                _spectralR[70] = 0.107243d;
                _spectralR[71] = 0.098510d;
                _spectralR[72] = 0.089753d;
                _spectralR[73] = 0.081075d;
                _spectralR[74] = 0.072627d;
                _spectralR[75] = 0.064637d;
                _spectralR[76] = 0.057373d;
                _spectralR[77] = 0.051077d;
                _spectralR[78] = 0.045911d;
                _spectralR[79] = 0.041936d;
                _spectralR[80] = 0.039114d;
                _spectralR[81] = 0.037327d;
                _spectralR[82] = 0.036407d;
                _spectralR[83] = 0.036176d;
                _spectralR[84] = 0.036479d;
                _spectralR[85] = 0.037189d;
                _spectralR[86] = 0.038209d;
                _spectralR[87] = 0.039466d;
                _spectralR[88] = 0.040913d;
                _spectralR[89] = 0.042514d;
                _spectralR[90] = 0.044224d;
                _spectralR[91] = 0.045978d;
                _spectralR[92] = 0.047705d;
                _spectralR[93] = 0.049365d;
                _spectralR[94] = 0.050962d;
                _spectralR[95] = 0.052533d;
                _spectralR[96] = 0.054105d;
                _spectralR[97] = 0.055670d;
                _spectralR[98] = 0.057185d;
                _spectralR[99] = 0.058597d;
                _spectralR[100] = 0.059865d;
                _spectralR[101] = 0.060967d;
                _spectralR[102] = 0.061926d;
                _spectralR[103] = 0.062826d;
                _spectralR[104] = 0.063813d;
                _spectralR[105] = 0.065045d;
                _spectralR[106] = 0.066618d;
                _spectralR[107] = 0.068531d;
                _spectralR[108] = 0.070693d;
                _spectralR[109] = 0.072981d;
                _spectralR[110] = 0.075306d;
                _spectralR[111] = 0.077635d;
                _spectralR[112] = 0.079960d;
                _spectralR[113] = 0.082248d;
                _spectralR[114] = 0.084405d;
                _spectralR[115] = 0.086300d;
                _spectralR[116] = 0.087820d;
                _spectralR[117] = 0.088921d;
                _spectralR[118] = 0.089662d;
                _spectralR[119] = 0.090196d;
                _spectralR[120] = 0.090730d;
                _spectralR[121] = 0.091472d;
                _spectralR[122] = 0.092572d;
                _spectralR[123] = 0.094091d;
                _spectralR[124] = 0.095983d;
                _spectralR[125] = 0.098125d;
                _spectralR[126] = 0.100369d;
                _spectralR[127] = 0.102589d;
                _spectralR[128] = 0.104715d;
                _spectralR[129] = 0.106714d;
                _spectralR[130] = 0.108555d;
                _spectralR[131] = 0.110183d;
                _spectralR[132] = 0.111531d;
                _spectralR[133] = 0.112574d;
                _spectralR[134] = 0.113373d;
                _spectralR[135] = 0.114078d;
                _spectralR[136] = 0.114876d;
                _spectralR[137] = 0.115919d;
                _spectralR[138] = 0.117263d;
                _spectralR[139] = 0.118872d;
                _spectralR[140] = 0.120650d;
                _spectralR[141] = 0.122487d;
                _spectralR[142] = 0.124265d;
                _spectralR[143] = 0.125869d;
                _spectralR[144] = 0.127194d;
                _spectralR[145] = 0.128175d;
                _spectralR[146] = 0.128810d;
                _spectralR[147] = 0.129168d;
                _spectralR[148] = 0.129361d;
                _spectralR[149] = 0.129527d;
                _spectralR[150] = 0.129855d;
                _spectralR[151] = 0.130612d;
                _spectralR[152] = 0.132162d;
                _spectralR[153] = 0.134927d;
                _spectralR[154] = 0.139302d;
                _spectralR[155] = 0.145584d;
                _spectralR[156] = 0.153939d;
                _spectralR[157] = 0.164406d;
                _spectralR[158] = 0.176913d;
                _spectralR[159] = 0.191292d;
                _spectralR[160] = 0.207317d;
                _spectralR[161] = 0.224744d;
                _spectralR[162] = 0.243372d;
                _spectralR[163] = 0.263101d;
                _spectralR[164] = 0.283944d;
                _spectralR[165] = 0.305965d;
                _spectralR[166] = 0.329159d;
                _spectralR[167] = 0.353350d;
                _spectralR[168] = 0.378186d;
                _spectralR[169] = 0.403202d;
                _spectralR[170] = 0.427928d;
                _spectralR[171] = 0.451991d;
                _spectralR[172] = 0.475174d;
                _spectralR[173] = 0.497416d;
                _spectralR[174] = 0.518741d;
                _spectralR[175] = 0.539198d;
                _spectralR[176] = 0.558829d;
                _spectralR[177] = 0.577668d;
                _spectralR[178] = 0.595766d;
                _spectralR[179] = 0.613189d;
                _spectralR[180] = 0.630021d;
                _spectralR[181] = 0.646350d;
                _spectralR[182] = 0.662259d;
                _spectralR[183] = 0.677804d;
                _spectralR[184] = 0.693020d;
                _spectralR[185] = 0.707933d;
                _spectralR[186] = 0.722580d;
                _spectralR[187] = 0.737000d;
                _spectralR[188] = 0.751221d;
                _spectralR[189] = 0.765251d;
                _spectralR[190] = 0.779093d;
                _spectralR[191] = 0.792761d;
                _spectralR[192] = 0.806291d;
                _spectralR[193] = 0.819724d;
                _spectralR[194] = 0.833075d;
                _spectralR[195] = 0.846303d;
                _spectralR[196] = 0.859294d;
                _spectralR[197] = 0.871869d;
                _spectralR[198] = 0.883797d;
                _spectralR[199] = 0.894817d;
                _spectralR[200] = 0.904712d;
                _spectralR[201] = 0.913388d;
                _spectralR[202] = 0.920920d;
                _spectralR[203] = 0.927490d;
                _spectralR[204] = 0.933260d;
                _spectralR[205] = 0.938303d;
                _spectralR[206] = 0.942612d;
                _spectralR[207] = 0.946197d;
                _spectralR[208] = 0.949142d;
                _spectralR[209] = 0.951601d;
                _spectralR[210] = 0.953726d;
                _spectralR[211] = 0.955608d;
                _spectralR[212] = 0.957258d;
                _spectralR[213] = 0.958647d;
                _spectralR[214] = 0.959773d;
                _spectralR[215] = 0.960699d;
                _spectralR[216] = 0.961526d;
                _spectralR[217] = 0.962337d;
                _spectralR[218] = 0.963149d;
                _spectralR[219] = 0.963945d;
                _spectralR[220] = 0.964728d;
                _spectralR[221] = 0.965549d;
                _spectralR[222] = 0.966471d;
                _spectralR[223] = 0.967528d;
                _spectralR[224] = 0.968704d;
                _spectralR[225] = 0.969952d;
                _spectralR[226] = 0.971224d;
                _spectralR[227] = 0.972473d;
                _spectralR[228] = 0.973648d;
                _spectralR[229] = 0.974705d;
                _spectralR[230] = 0.975628d;
                _spectralR[231] = 0.976448d;
                _spectralR[232] = 0.977232d;
                _spectralR[233] = 0.978028d;
                _spectralR[234] = 0.978840d;
                _spectralR[235] = 0.979649d;
                _spectralR[236] = 0.980473d;
                _spectralR[237] = 0.981379d;
                _spectralR[238] = 0.982441d;
                _spectralR[239] = 0.983657d;
                _spectralR[240] = 0.984909d;
                _spectralR[241] = 0.985998d;
                _spectralR[242] = 0.986709d;
                _spectralR[243] = 0.986866d;
                _spectralR[244] = 0.986367d;
                _spectralR[245] = 0.985181d;
                _spectralR[246] = 0.983328d;
                _spectralR[247] = 0.980818d;
                _spectralR[248] = 0.977604d;
                _spectralR[249] = 0.973585d;
                _spectralR[250] = 0.968660d;
                _spectralR[251] = 0.962789d;
                _spectralR[252] = 0.955971d;
                _spectralR[253] = 0.948157d;
                _spectralR[254] = 0.939205d;
                _spectralR[255] = 0.928927d;
                _spectralR[256] = 0.917210d;
                _spectralR[257] = 0.904103d;
                _spectralR[258] = 0.889820d;
                _spectralR[259] = 0.874668d;
                _spectralR[260] = 0.858947d;
                _spectralR[261] = 0.842880d;
                _spectralR[262] = 0.826602d;
                _spectralR[263] = 0.810201d;
                _spectralR[264] = 0.793767d;
                _spectralR[265] = 0.777381d;
                _spectralR[266] = 0.761076d;
                _spectralR[267] = 0.744813d;
                _spectralR[268] = 0.728530d;
                _spectralR[269] = 0.712220d;
                _spectralR[270] = 0.695992d;
                _spectralR[271] = 0.680040d;
                _spectralR[272] = 0.664561d;
                _spectralR[273] = 0.649666d;
                _spectralR[274] = 0.635350d;
                _spectralR[275] = 0.621501d;
                _spectralR[276] = 0.607958d;
                _spectralR[277] = 0.594569d;
                _spectralR[278] = 0.581252d;
                _spectralR[279] = 0.568005d;
                _spectralR[280] = 0.554870d;
                _spectralR[281] = 0.541879d;
                _spectralR[282] = 0.529023d;
                _spectralR[283] = 0.516281d;
                _spectralR[284] = 0.503662d;
                _spectralR[285] = 0.491202d;
                _spectralR[286] = 0.478930d;
                _spectralR[287] = 0.466817d;
                _spectralR[288] = 0.454780d;
                _spectralR[289] = 0.442726d;
                _spectralR[290] = 0.430617d;
                _spectralR[291] = 0.418515d;
                _spectralR[292] = 0.406552d;
                _spectralR[293] = 0.394864d;
                _spectralR[294] = 0.383527d;
                _spectralR[295] = 0.372554d;
                _spectralR[296] = 0.361940d;
                _spectralR[297] = 0.351674d;
                _spectralR[298] = 0.341727d;
                _spectralR[299] = 0.332031d;
                _spectralR[300] = 0.322523d;
                _spectralR[301] = 0.313184d;
                _spectralR[302] = 0.304040d;
                _spectralR[303] = 0.295111d;
                _spectralR[304] = 0.286357d;
                _spectralR[305] = 0.277694d;
                _spectralR[306] = 0.269059d;
                _spectralR[307] = 0.260463d;
                _spectralR[308] = 0.251973d;
                _spectralR[309] = 0.243655d;
                _spectralR[310] = 0.235525d;
                _spectralR[311] = 0.227555d;
                _spectralR[312] = 0.219713d;
                _spectralR[313] = 0.212001d;
                _spectralR[314] = 0.204462d;
                _spectralR[315] = 0.197153d;
                _spectralR[316] = 0.190106d;
                _spectralR[317] = 0.183324d;
                _spectralR[318] = 0.176802d;
                _spectralR[319] = 0.170557d;
                _spectralR[320] = 0.164628d;
                _spectralR[321] = 0.159046d;
                _spectralR[322] = 0.153807d;
                _spectralR[323] = 0.148880d;
                _spectralR[324] = 0.144253d;
                _spectralR[325] = 0.139945d;
                _spectralR[326] = 0.135965d;
                _spectralR[327] = 0.132263d;
                _spectralR[328] = 0.128738d;
                _spectralR[329] = 0.125305d;
                _spectralR[330] = 0.121963d;
                _spectralR[331] = 0.118785d;
                _spectralR[332] = 0.115839d;
                _spectralR[333] = 0.113116d;
                _spectralR[334] = 0.110513d;
                _spectralR[335] = 0.107904d;
                _spectralR[336] = 0.105208d;
                _spectralR[337] = 0.102433d;
                _spectralR[338] = 0.099636d;
                _spectralR[339] = 0.096877d;
                _spectralR[340] = 0.094175d;
                _spectralR[341] = 0.091517d;
                _spectralR[342] = 0.088875d;
                _spectralR[343] = 0.086217d;
                _spectralR[344] = 0.083515d;
                _spectralR[345] = 0.080756d;
                _spectralR[346] = 0.077960d;
                _spectralR[347] = 0.075189d;
                _spectralR[348] = 0.072512d;
                _spectralR[349] = 0.069959d;
                _spectralR[350] = 0.067498d;
                _spectralR[351] = 0.065051d;
                _spectralR[352] = 0.062541d;
                _spectralR[353] = 0.059923d;
                _spectralR[354] = 0.057185d;
                _spectralR[355] = 0.054345d;
                _spectralR[356] = 0.051433d;
                _spectralR[357] = 0.048466d;
                _spectralR[358] = 0.045444d;
                _spectralR[359] = 0.042359d;
                _spectralR[360] = 0.039240d;
                _spectralR[361] = 0.036165d;
                _spectralR[362] = 0.033243d;
                _spectralR[363] = 0.030586d;
                _spectralR[364] = 0.028298d;
                _spectralR[365] = 0.026467d;
                _spectralR[366] = 0.025143d;
                _spectralR[367] = 0.024301d;
                _spectralR[368] = 0.023842d;
                _spectralR[369] = 0.023629d;
                _spectralR[370] = 0.023529d;

                // The green table uses the same indexing, 0 to 370, and must keep exactly
                // Wavelengths entries, since WavelengthToRgb reads all three tables at one index.
                _spectralG[0] = 0.003922d;
                _spectralG[1] = 0.002822d;
                _spectralG[2] = 0.001841d;
                _spectralG[3] = 0.001068d;
                _spectralG[4] = 0.000539d;
                _spectralG[5] = 0.000231d;
                _spectralG[6] = 0.000082d;
                _spectralG[7] = 0.000023d;
                _spectralG[8] = 0.000005d;
                _spectralG[9] = 0.000001d;
                _spectralG[10] = 0.000000d;
                _spectralG[11] = 0.000000d;
                _spectralG[12] = 0.000000d;
                _spectralG[13] = 0.000000d;
                _spectralG[14] = 0.000000d;
                _spectralG[15] = 0.000000d;
                _spectralG[16] = 0.000000d;
                _spectralG[17] = 0.000001d;
                _spectralG[18] = 0.000005d;
                _spectralG[19] = 0.000023d;
                _spectralG[20] = 0.000081d;
                _spectralG[21] = 0.000226d;
                _spectralG[22] = 0.000516d;
                _spectralG[23] = 0.000987d;
                _spectralG[24] = 0.001615d;
                _spectralG[25] = 0.002306d;
                _spectralG[26] = 0.002935d;
                _spectralG[27] = 0.003406d;
                _spectralG[28] = 0.003701d;
                _spectralG[29] = 0.003864d;
                _spectralG[30] = 0.003980d;
                _spectralG[31] = 0.004143d;
                _spectralG[32] = 0.004438d;
                _spectralG[33] = 0.004914d;
                _spectralG[34] = 0.005560d;
                _spectralG[35] = 0.006310d;
                _spectralG[36] = 0.007087d;
                _spectralG[37] = 0.007867d;
                _spectralG[38] = 0.008690d;
                _spectralG[39] = 0.009627d;
                _spectralG[40] = 0.010729d;
                _spectralG[41] = 0.012010d;
                _spectralG[42] = 0.013466d;
                _spectralG[43] = 0.015082d;
                _spectralG[44] = 0.016836d;
                _spectralG[45] = 0.018691d;
                _spectralG[46] = 0.020607d;
                _spectralG[47] = 0.022553d;
                _spectralG[48] = 0.024511d;
                _spectralG[49] = 0.026476d;
                _spectralG[50] = 0.028455d;
                _spectralG[51] = 0.030473d;
                _spectralG[52] = 0.032580d;
                _spectralG[53] = 0.034835d;
                _spectralG[54] = 0.037286d;
                _spectralG[55] = 0.039938d;
                _spectralG[56] = 0.042758d;
                _spectralG[57] = 0.045723d;
                _spectralG[58] = 0.048871d;
                _spectralG[59] = 0.052330d;
                _spectralG[60] = 0.056286d;
                _spectralG[61] = 0.060942d;
                _spectralG[62] = 0.066472d;
                _spectralG[63] = 0.073008d;
                _spectralG[64] = 0.080628d;
                _spectralG[65] = 0.089328d;
                _spectralG[66] = 0.098963d;
                _spectralG[67] = 0.109210d;
                _spectralG[68] = 0.119623d;
                _spectralG[69] = 0.129776d;
                _spectralG[70] = 0.139424d;
                _spectralG[71] = 0.148549d;
                _spectralG[72] = 0.157265d;
                _spectralG[73] = 0.165667d;
                _spectralG[74] = 0.173756d;
                _spectralG[75] = 0.181473d;
                _spectralG[76] = 0.188789d;
                _spectralG[77] = 0.195747d;
                _spectralG[78] = 0.202429d;
                _spectralG[79] = 0.208896d;
                _spectralG[80] = 0.215164d;
                _spectralG[81] = 0.221233d;
                _spectralG[82] = 0.227138d;
                _spectralG[83] = 0.232965d;
                _spectralG[84] = 0.238819d;
                _spectralG[85] = 0.244757d;
                _spectralG[86] = 0.250767d;
                _spectralG[87] = 0.256818d;
                _spectralG[88] = 0.262918d;
                _spectralG[89] = 0.269130d;
                _spectralG[90] = 0.275521d;
                _spectralG[91] = 0.282113d;
                _spectralG[92] = 0.288889d;
                _spectralG[93] = 0.295837d;
                _spectralG[94] = 0.302976d;
                _spectralG[95] = 0.310326d;
                _spectralG[96] = 0.317874d;
                _spectralG[97] = 0.325571d;
                _spectralG[98] = 0.333357d;
                _spectralG[99] = 0.341182d;
                _spectralG[100] = 0.349021d;
                _spectralG[101] = 0.356868d;
                _spectralG[102] = 0.364729d;
                _spectralG[103] = 0.372630d;
                _spectralG[104] = 0.380618d;
                _spectralG[105] = 0.388751d;
                _spectralG[106] = 0.397066d;
                _spectralG[107] = 0.405542d;
                _spectralG[108] = 0.414095d;
                _spectralG[109] = 0.422628d;
                _spectralG[110] = 0.431106d;
                _spectralG[111] = 0.439588d;
                _spectralG[112] = 0.448197d;
                _spectralG[113] = 0.457039d;
                _spectralG[114] = 0.466144d;
                _spectralG[115] = 0.475473d;
                _spectralG[116] = 0.484990d;
                _spectralG[117] = 0.494721d;
                _spectralG[118] = 0.504737d;
                _spectralG[119] = 0.515090d;
                _spectralG[120] = 0.525740d;
                _spectralG[121] = 0.536579d;
                _spectralG[122] = 0.547504d;
                _spectralG[123] = 0.558483d;
                _spectralG[124] = 0.569539d;
                _spectralG[125] = 0.580683d;
                _spectralG[126] = 0.591867d;
                _spectralG[127] = 0.603016d;
                _spectralG[128] = 0.614094d;
                _spectralG[129] = 0.625150d;
                _spectralG[130] = 0.636282d;
                _spectralG[131] = 0.647574d;
                _spectralG[132] = 0.659044d;
                _spectralG[133] = 0.670641d;
                _spectralG[134] = 0.682271d;
                _spectralG[135] = 0.693810d;
                _spectralG[136] = 0.705113d;
                _spectralG[137] = 0.716039d;
                _spectralG[138] = 0.726496d;
                _spectralG[139] = 0.736484d;
                _spectralG[140] = 0.746087d;
                _spectralG[141] = 0.755427d;
                _spectralG[142] = 0.764596d;
                _spectralG[143] = 0.773619d;
                _spectralG[144] = 0.782466d;
                _spectralG[145] = 0.791088d;
                _spectralG[146] = 0.799461d;
                _spectralG[147] = 0.807612d;
                _spectralG[148] = 0.815604d;
                _spectralG[149] = 0.823505d;
                _spectralG[150] = 0.831362d;
                _spectralG[151] = 0.839192d;
                _spectralG[152] = 0.846977d;
                _spectralG[153] = 0.854670d;
                _spectralG[154] = 0.862200d;
                _spectralG[155] = 0.869491d;
                _spectralG[156] = 0.876480d;
                _spectralG[157] = 0.883116d;
                _spectralG[158] = 0.889343d;
                _spectralG[159] = 0.895094d;
                _spectralG[160] = 0.900318d;
                _spectralG[161] = 0.905001d;
                _spectralG[162] = 0.909153d;
                _spectralG[163] = 0.912762d;
                _spectralG[164] = 0.915751d;
                _spectralG[165] = 0.918003d;
                _spectralG[166] = 0.919415d;
                _spectralG[167] = 0.919946d;
                _spectralG[168] = 0.919624d;
                _spectralG[169] = 0.918543d;
                _spectralG[170] = 0.916846d;
                _spectralG[171] = 0.914704d;
                _spectralG[172] = 0.912271d;
                _spectralG[173] = 0.909635d;
                _spectralG[174] = 0.906803d;
                _spectralG[175] = 0.903722d;
                _spectralG[176] = 0.900339d;
                _spectralG[177] = 0.896646d;
                _spectralG[178] = 0.892679d;
                _spectralG[179] = 0.888499d;
                _spectralG[180] = 0.884164d;
                _spectralG[181] = 0.879747d;
                _spectralG[182] = 0.875328d;
                _spectralG[183] = 0.870965d;
                _spectralG[184] = 0.866648d;
                _spectralG[185] = 0.862300d;
                _spectralG[186] = 0.857831d;
                _spectralG[187] = 0.853187d;
                _spectralG[188] = 0.848363d;
                _spectralG[189] = 0.843358d;
                _spectralG[190] = 0.838141d;
                _spectralG[191] = 0.832663d;
                _spectralG[192] = 0.826906d;
                _spectralG[193] = 0.820909d;
                _spectralG[194] = 0.814722d;
                _spectralG[195] = 0.808339d;
                _spectralG[196] = 0.801679d;
                _spectralG[197] = 0.794628d;
                _spectralG[198] = 0.787097d;
                _spectralG[199] = 0.779069d;
                _spectralG[200] = 0.770598d;
                _spectralG[201] = 0.761778d;
                _spectralG[202] = 0.752705d;
                _spectralG[203] = 0.743458d;
                _spectralG[204] = 0.734101d;
                _spectralG[205] = 0.724693d;
                _spectralG[206] = 0.715278d;
                _spectralG[207] = 0.705864d;
                _spectralG[208] = 0.696425d;
                _spectralG[209] = 0.686925d;
                _spectralG[210] = 0.677368d;
                _spectralG[211] = 0.667812d;
                _spectralG[212] = 0.658345d;
                _spectralG[213] = 0.649046d;
                _spectralG[214] = 0.639935d;
                _spectralG[215] = 0.630983d;
                _spectralG[216] = 0.622141d;
                _spectralG[217] = 0.613385d;
                _spectralG[218] = 0.604706d;
                _spectralG[219] = 0.596078d;
                _spectralG[220] = 0.587451d;
                _spectralG[221] = 0.578771d;
                _spectralG[222] = 0.570011d;
                _spectralG[223] = 0.561151d;
                _spectralG[224] = 0.552140d;
                _spectralG[225] = 0.542885d;
                _spectralG[226] = 0.533294d;
                _spectralG[227] = 0.523352d;
                _spectralG[228] = 0.513144d;
                _spectralG[229] = 0.502815d;
                _spectralG[230] = 0.492462d;
                _spectralG[231] = 0.482040d;
                _spectralG[232] = 0.471366d;
                _spectralG[233] = 0.460245d;
                _spectralG[234] = 0.448598d;
                _spectralG[235] = 0.436516d;
                _spectralG[236] = 0.424162d;
                _spectralG[237] = 0.411649d;
                _spectralG[238] = 0.398978d;
                _spectralG[239] = 0.386073d;
                _spectralG[240] = 0.372859d;
                _spectralG[241] = 0.359285d;
                _spectralG[242] = 0.345304d;
                _spectralG[243] = 0.330843d;
                _spectralG[244] = 0.315808d;
                _spectralG[245] = 0.300145d;
                _spectralG[246] = 0.283899d;
                _spectralG[247] = 0.267238d;
                _spectralG[248] = 0.250444d;
                _spectralG[249] = 0.233860d;
                _spectralG[250] = 0.217844d;
                _spectralG[251] = 0.202722d;
                _spectralG[252] = 0.188760d;
                _spectralG[253] = 0.176164d;
                _spectralG[254] = 0.165091d;
                _spectralG[255] = 0.155683d;
                _spectralG[256] = 0.148062d;
                _spectralG[257] = 0.142287d;
                _spectralG[258] = 0.138273d;
                _spectralG[259] = 0.135765d;
                _spectralG[260] = 0.134383d;
                _spectralG[261] = 0.133724d;
                _spectralG[262] = 0.133460d;
                _spectralG[263] = 0.133386d;
                _spectralG[264] = 0.133415d;
                _spectralG[265] = 0.133536d;
                _spectralG[266] = 0.133762d;
                _spectralG[267] = 0.134066d;
                _spectralG[268] = 0.134327d;
                _spectralG[269] = 0.134339d;
                _spectralG[270] = 0.133882d;
                _spectralG[271] = 0.132824d;
                _spectralG[272] = 0.131179d;
                _spectralG[273] = 0.129075d;
                _spectralG[274] = 0.126682d;
                _spectralG[275] = 0.124131d;
                _spectralG[276] = 0.121486d;
                _spectralG[277] = 0.118745d;
                _spectralG[278] = 0.115882d;
                _spectralG[279] = 0.112888d;
                _spectralG[280] = 0.109805d;
                _spectralG[281] = 0.106725d;
                _spectralG[282] = 0.103744d;
                _spectralG[283] = 0.100920d;
                _spectralG[284] = 0.098265d;
                _spectralG[285] = 0.095756d;
                _spectralG[286] = 0.093350d;
                _spectralG[287] = 0.090993d;
                _spectralG[288] = 0.088645d;
                _spectralG[289] = 0.086298d;
                _spectralG[290] = 0.083991d;
                _spectralG[291] = 0.081788d;
                _spectralG[292] = 0.079739d;
                _spectralG[293] = 0.077866d;
                _spectralG[294] = 0.076148d;
                _spectralG[295] = 0.074533d;
                _spectralG[296] = 0.072958d;
                _spectralG[297] = 0.071380d;
                _spectralG[298] = 0.069796d;
                _spectralG[299] = 0.068220d;
                _spectralG[300] = 0.066648d;
                _spectralG[301] = 0.065047d;
                _spectralG[302] = 0.063373d;
                _spectralG[303] = 0.061601d;
                _spectralG[304] = 0.059742d;
                _spectralG[305] = 0.057824d;
                _spectralG[306] = 0.055879d;
                _spectralG[307] = 0.053925d;
                _spectralG[308] = 0.051980d;
                _spectralG[309] = 0.050062d;
                _spectralG[310] = 0.048203d;
                _spectralG[311] = 0.046431d;
                _spectralG[312] = 0.044757d;
                _spectralG[313] = 0.043156d;
                _spectralG[314] = 0.041584d;
                _spectralG[315] = 0.040008d;
                _spectralG[316] = 0.038424d;
                _spectralG[317] = 0.036851d;
                _spectralG[318] = 0.035294d;
                _spectralG[319] = 0.033738d;
                _spectralG[320] = 0.032168d;
                _spectralG[321] = 0.030599d;
                _spectralG[322] = 0.029066d;
                _spectralG[323] = 0.027596d;
                _spectralG[324] = 0.026184d;
                _spectralG[325] = 0.024792d;
                _spectralG[326] = 0.023366d;
                _spectralG[327] = 0.021857d;
                _spectralG[328] = 0.020241d;
                _spectralG[329] = 0.018545d;
                _spectralG[330] = 0.016849d;
                _spectralG[331] = 0.015266d;
                _spectralG[332] = 0.013897d;
                _spectralG[333] = 0.012775d;
                _spectralG[334] = 0.011850d;
                _spectralG[335] = 0.011023d;
                _spectralG[336] = 0.010213d;
                _spectralG[337] = 0.009401d;
                _spectralG[338] = 0.008609d;
                _spectralG[339] = 0.007844d;
                _spectralG[340] = 0.007082d;
                _spectralG[341] = 0.006309d;
                _spectralG[342] = 0.005560d;
                _spectralG[343] = 0.004914d;
                _spectralG[344] = 0.004438d;
                _spectralG[345] = 0.004148d;
                _spectralG[346] = 0.004003d;
                _spectralG[347] = 0.003945d;
                _spectralG[348] = 0.003927d;
                _spectralG[349] = 0.003922d;
                _spectralG[350] = 0.003922d;
                _spectralG[351] = 0.003922d;
                _spectralG[352] = 0.003922d;
                _spectralG[353] = 0.003922d;
                _spectralG[354] = 0.003922d;
                _spectralG[355] = 0.003922d;
                _spectralG[356] = 0.003922d;
                _spectralG[357] = 0.003922d;
                _spectralG[358] = 0.003922d;
                _spectralG[359] = 0.003922d;
                _spectralG[360] = 0.003922d;
                _spectralG[361] = 0.003922d;
                _spectralG[362] = 0.003927d;
                _spectralG[363] = 0.003945d;
                _spectralG[364] = 0.004004d;
                _spectralG[365] = 0.004153d;
                _spectralG[366] = 0.004461d;
                _spectralG[367] = 0.004990d;
                _spectralG[368] = 0.005763d;
                _spectralG[369] = 0.006744d;
                _spectralG[370] = 0.007843d;

                // The blue table follows the same layout. It is the last one filled, so when the
                // lock is released all three tables hold their full set of values.
                _spectralB[0] = 0.023529d;
                _spectralB[1] = 0.022436d;
                _spectralB[2] = 0.021704d;
                _spectralB[3] = 0.021568d;
                _spectralB[4] = 0.022070d;
                _spectralB[5] = 0.023092d;
                _spectralB[6] = 0.024436d;
                _spectralB[7] = 0.025928d;
                _spectralB[8] = 0.027476d;
                _spectralB[9] = 0.029071d;
                _spectralB[10] = 0.030745d;
                _spectralB[11] = 0.032518d;
                _spectralB[12] = 0.034380d;
                _spectralB[13] = 0.036312d;
                _spectralB[14] = 0.038302d;
                _spectralB[15] = 0.040361d;
                _spectralB[16] = 0.042510d;
                _spectralB[17] = 0.044758d;
                _spectralB[18] = 0.047088d;
                _spectralB[19] = 0.049475d;
                _spectralB[20] = 0.051941d;
                _spectralB[21] = 0.054591d;
                _spectralB[22] = 0.057597d;
                _spectralB[23] = 0.061115d;
                _spectralB[24] = 0.065208d;
                _spectralB[25] = 0.069825d;
                _spectralB[26] = 0.074846d;
                _spectralB[27] = 0.080159d;
                _spectralB[28] = 0.085686d;
                _spectralB[29] = 0.091393d;
                _spectralB[30] = 0.097290d;
                _spectralB[31] = 0.103437d;
                _spectralB[32] = 0.109952d;
                _spectralB[33] = 0.116960d;
                _spectralB[34] = 0.124531d;
                _spectralB[35] = 0.132657d;
                _spectralB[36] = 0.141292d;
                _spectralB[37] = 0.150430d;
                _spectralB[38] = 0.160120d;
                _spectralB[39] = 0.170414d;
                _spectralB[40] = 0.181304d;
                _spectralB[41] = 0.192719d;
                _spectralB[42] = 0.204570d;
                _spectralB[43] = 0.216784d;
                _spectralB[44] = 0.229303d;
                _spectralB[45] = 0.242063d;
                _spectralB[46] = 0.254988d;
                _spectralB[47] = 0.268016d;
                _spectralB[48] = 0.281114d;
                _spectralB[49] = 0.294287d;
                _spectralB[50] = 0.307562d;
                _spectralB[51] = 0.320964d;
                _spectralB[52] = 0.334505d;
                _spectralB[53] = 0.348183d;
                _spectralB[54] = 0.362005d;
                _spectralB[55] = 0.375986d;
                _spectralB[56] = 0.390116d;
                _spectralB[57] = 0.404295d;
                _spectralB[58] = 0.418311d;
                _spectralB[59] = 0.431862d;
                _spectralB[60] = 0.444598d;
                _spectralB[61] = 0.456151d;
                _spectralB[62] = 0.466131d;
                _spectralB[63] = 0.474145d;
                _spectralB[64] = 0.479874d;
                _spectralB[65] = 0.483186d;
                _spectralB[66] = 0.484204d;
                _spectralB[67] = 0.483276d;
                _spectralB[68] = 0.480856d;
                _spectralB[69] = 0.477371d;
                _spectralB[70] = 0.473131d;
                _spectralB[71] = 0.468335d;
                _spectralB[72] = 0.463116d;
                _spectralB[73] = 0.457592d;
                _spectralB[74] = 0.451875d;
                _spectralB[75] = 0.446060d;
                _spectralB[76] = 0.440215d;
                _spectralB[77] = 0.434400d;
                _spectralB[78] = 0.428687d;
                _spectralB[79] = 0.423180d;
                _spectralB[80] = 0.418014d;
                _spectralB[81] = 0.413338d;
                _spectralB[82] = 0.409298d;
                _spectralB[83] = 0.406012d;
                _spectralB[84] = 0.403547d;
                _spectralB[85] = 0.401892d;
                _spectralB[86] = 0.400963d;
                _spectralB[87] = 0.400650d;
                _spectralB[88] = 0.400876d;
                _spectralB[89] = 0.401619d;
                _spectralB[90] = 0.402858d;
                _spectralB[91] = 0.404525d;
                _spectralB[92] = 0.406477d;
                _spectralB[93] = 0.408553d;
                _spectralB[94] = 0.410626d;
                _spectralB[95] = 0.412625d;
                _spectralB[96] = 0.414519d;
                _spectralB[97] = 0.416286d;
                _spectralB[98] = 0.417906d;
                _spectralB[99] = 0.419363d;
                _spectralB[100] = 0.420644d;
                _spectralB[101] = 0.421746d;
                _spectralB[102] = 0.422687d;
                _spectralB[103] = 0.423529d;
                _spectralB[104] = 0.424372d;
                _spectralB[105] = 0.425312d;
                _spectralB[106] = 0.426410d;
                _spectralB[107] = 0.427672d;
                _spectralB[108] = 0.429066d;
                _spectralB[109] = 0.430523d;
                _spectralB[110] = 0.431943d;
                _spectralB[111] = 0.433222d;
                _spectralB[112] = 0.434307d;
                _spectralB[113] = 0.435236d;
                _spectralB[114] = 0.436118d;
                _spectralB[115] = 0.437073d;
                _spectralB[116] = 0.438174d;
                _spectralB[117] = 0.439442d;
                _spectralB[118] = 0.440853d;
                _spectralB[119] = 0.442365d;
                _spectralB[120] = 0.443915d;
                _spectralB[121] = 0.445444d;
                _spectralB[122] = 0.446909d;
                _spectralB[123] = 0.448302d;
                _spectralB[124] = 0.449631d;
                _spectralB[125] = 0.450889d;
                _spectralB[126] = 0.452032d;
                _spectralB[127] = 0.452973d;
                _spectralB[128] = 0.453601d;
                _spectralB[129] = 0.453818d;
                _spectralB[130] = 0.453579d;
                _spectralB[131] = 0.452892d;
                _spectralB[132] = 0.451806d;
                _spectralB[133] = 0.450372d;
                _spectralB[134] = 0.448638d;
                _spectralB[135] = 0.446659d;
                _spectralB[136] = 0.444497d;
                _spectralB[137] = 0.442196d;
                _spectralB[138] = 0.439738d;
                _spectralB[139] = 0.437051d;
                _spectralB[140] = 0.434051d;
                _spectralB[141] = 0.430687d;
                _spectralB[142] = 0.426946d;
                _spectralB[143] = 0.422817d;
                _spectralB[144] = 0.418259d;
                _spectralB[145] = 0.413208d;
                _spectralB[146] = 0.407589d;
                _spectralB[147] = 0.401344d;
                _spectralB[148] = 0.394419d;
                _spectralB[149] = 0.386757d;
                _spectralB[150] = 0.378297d;
                _spectralB[151] = 0.369002d;
                _spectralB[152] = 0.358897d;
                _spectralB[153] = 0.348074d;
                _spectralB[154] = 0.336657d;
                _spectralB[155] = 0.324725d;
                _spectralB[156] = 0.312268d;
                _spectralB[157] = 0.299175d;
                _spectralB[158] = 0.285285d;
                _spectralB[159] = 0.270464d;
                _spectralB[160] = 0.254707d;
                _spectralB[161] = 0.238214d;
                _spectralB[162] = 0.221421d;
                _spectralB[163] = 0.204945d;
                _spectralB[164] = 0.189473d;
                _spectralB[165] = 0.175635d;
                _spectralB[166] = 0.163884d;
                _spectralB[167] = 0.154431d;
                _spectralB[168] = 0.147226d;
                _spectralB[169] = 0.142010d;
                _spectralB[170] = 0.138395d;
                _spectralB[171] = 0.135947d;
                _spectralB[172] = 0.134258d;
                _spectralB[173] = 0.133003d;
                _spectralB[174] = 0.131979d;
                _spectralB[175] = 0.131115d;
                _spectralB[176] = 0.130423d;
                _spectralB[177] = 0.129933d;
                _spectralB[178] = 0.129639d;
                _spectralB[179] = 0.129493d;
                _spectralB[180] = 0.129435d;
                _spectralB[181] = 0.129417d;
                _spectralB[182] = 0.129412d;
                _spectralB[183] = 0.129407d;
                _spectralB[184] = 0.129389d;
                _spectralB[185] = 0.129331d;
                _spectralB[186] = 0.129186d;
                _spectralB[187] = 0.128896d;
                _spectralB[188] = 0.128425d;
                _spectralB[189] = 0.127796d;
                _spectralB[190] = 0.127105d;
                _spectralB[191] = 0.126477d;
                _spectralB[192] = 0.126007d;
                _spectralB[193] = 0.125722d;
                _spectralB[194] = 0.125602d;
                _spectralB[195] = 0.125635d;
                _spectralB[196] = 0.125890d;
                _spectralB[197] = 0.126565d;
                _spectralB[198] = 0.128008d;
                _spectralB[199] = 0.130678d;
                _spectralB[200] = 0.135034d;
                _spectralB[201] = 0.141398d;
                _spectralB[202] = 0.149832d;
                _spectralB[203] = 0.160099d;
                _spectralB[204] = 0.171700d;
                _spectralB[205] = 0.183994d;
                _spectralB[206] = 0.196354d;
                _spectralB[207] = 0.208298d;
                _spectralB[208] = 0.219543d;
                _spectralB[209] = 0.229958d;
                _spectralB[210] = 0.239468d;
                _spectralB[211] = 0.248014d;
                _spectralB[212] = 0.255573d;
                _spectralB[213] = 0.262178d;
                _spectralB[214] = 0.267905d;
                _spectralB[215] = 0.272822d;
                _spectralB[216] = 0.276946d;
                _spectralB[217] = 0.280252d;
                _spectralB[218] = 0.282708d;
                _spectralB[219] = 0.284324d;
                _spectralB[220] = 0.285162d;
                _spectralB[221] = 0.285311d;
                _spectralB[222] = 0.284841d;
                _spectralB[223] = 0.283778d;
                _spectralB[224] = 0.282122d;
                _spectralB[225] = 0.279878d;
                _spectralB[226] = 0.277079d;
                _spectralB[227] = 0.273773d;
                _spectralB[228] = 0.269997d;
                _spectralB[229] = 0.265732d;
                _spectralB[230] = 0.260905d;
                _spectralB[231] = 0.255445d;
                _spectralB[232] = 0.249365d;
                _spectralB[233] = 0.242796d;
                _spectralB[234] = 0.235922d;
                _spectralB[235] = 0.228874d;
                _spectralB[236] = 0.221653d;
                _spectralB[237] = 0.214148d;
                _spectralB[238] = 0.206229d;
                _spectralB[239] = 0.197822d;
                _spectralB[240] = 0.188917d;
                _spectralB[241] = 0.179517d;
                _spectralB[242] = 0.169605d;
                _spectralB[243] = 0.159170d;
                _spectralB[244] = 0.148249d;
                _spectralB[245] = 0.136949d;
                _spectralB[246] = 0.125420d;
                _spectralB[247] = 0.113837d;
                _spectralB[248] = 0.102407d;
                _spectralB[249] = 0.091413d;
                _spectralB[250] = 0.081234d;
                _spectralB[251] = 0.072303d;
                _spectralB[252] = 0.065000d;
                _spectralB[253] = 0.059549d;
                _spectralB[254] = 0.055984d;
                _spectralB[255] = 0.054200d;
                _spectralB[256] = 0.054038d;
                _spectralB[257] = 0.055323d;
                _spectralB[258] = 0.057845d;
                _spectralB[259] = 0.061314d;
                _spectralB[260] = 0.065358d;
                _spectralB[261] = 0.069567d;
                _spectralB[262] = 0.073546d;
                _spectralB[263] = 0.076907d;
                _spectralB[264] = 0.079221d;
                _spectralB[265] = 0.080024d;
                _spectralB[266] = 0.078910d;
                _spectralB[267] = 0.075696d;
                _spectralB[268] = 0.070529d;
                _spectralB[269] = 0.063891d;
                _spectralB[270] = 0.056483d;
                _spectralB[271] = 0.049066d;
                _spectralB[272] = 0.042307d;
                _spectralB[273] = 0.036659d;
                _spectralB[274] = 0.032304d;
                _spectralB[275] = 0.029156d;
                _spectralB[276] = 0.026948d;
                _spectralB[277] = 0.025366d;
                _spectralB[278] = 0.024139d;
                _spectralB[279] = 0.023088d;
                _spectralB[280] = 0.022124d;
                _spectralB[281] = 0.021224d;
                _spectralB[282] = 0.020392d;
                _spectralB[283] = 0.019612d;
                _spectralB[284] = 0.018843d;
                _spectralB[285] = 0.018051d;
                _spectralB[286] = 0.017244d;
                _spectralB[287] = 0.016452d;
                _spectralB[288] = 0.015687d;
                _spectralB[289] = 0.014925d;
                _spectralB[290] = 0.014152d;
                _spectralB[291] = 0.013403d;
                _spectralB[292] = 0.012757d;
                _spectralB[293] = 0.012281d;
                _spectralB[294] = 0.011990d;
                _spectralB[295] = 0.011841d;
                _spectralB[296] = 0.011765d;
                _spectralB[297] = 0.011689d;
                _spectralB[298] = 0.011539d;
                _spectralB[299] = 0.011248d;
                _spectralB[300] = 0.010773d;
                _spectralB[301] = 0.010126d;
                _spectralB[302] = 0.009377d;
                _spectralB[303] = 0.008604d;
                _spectralB[304] = 0.007843d;
                _spectralB[305] = 0.007082d;
                _spectralB[306] = 0.006309d;
                _spectralB[307] = 0.005560d;
                _spectralB[308] = 0.004914d;
                _spectralB[309] = 0.004438d;
                _spectralB[310] = 0.004148d;
                _spectralB[311] = 0.004003d;
                _spectralB[312] = 0.003945d;
                _spectralB[313] = 0.003927d;
                _spectralB[314] = 0.003922d;
                _spectralB[315] = 0.003921d;
                _spectralB[316] = 0.003917d;
                _spectralB[317] = 0.003898d;
                _spectralB[318] = 0.003840d;
                _spectralB[319] = 0.003695d;
                _spectralB[320] = 0.003406d;
                _spectralB[321] = 0.002934d;
                _spectralB[322] = 0.002306d;
                _spectralB[323] = 0.001615d;
                _spectralB[324] = 0.000987d;
                _spectralB[325] = 0.000516d;
                _spectralB[326] = 0.000226d;
                _spectralB[327] = 0.000081d;
                _spectralB[328] = 0.000023d;
                _spectralB[329] = 0.000005d;
                _spectralB[330] = 0.000001d;
                _spectralB[331] = 0.000000d;
                _spectralB[332] = 0.000000d;
                _spectralB[333] = 0.000000d;
                _spectralB[334] = 0.000000d;
                _spectralB[335] = 0.000000d;
                _spectralB[336] = 0.000000d;
                _spectralB[337] = 0.000000d;
                _spectralB[338] = 0.000000d;
                _spectralB[339] = 0.000000d;
                _spectralB[340] = 0.000000d;
                _spectralB[341] = 0.000000d;
                _spectralB[342] = 0.000000d;
                _spectralB[343] = 0.000000d;
                _spectralB[344] = 0.000000d;
                _spectralB[345] = 0.000000d;
                _spectralB[346] = 0.000000d;
                _spectralB[347] = 0.000000d;
                _spectralB[348] = 0.000000d;
                _spectralB[349] = 0.000000d;
                _spectralB[350] = 0.000000d;
                _spectralB[351] = 0.000000d;
                _spectralB[352] = 0.000000d;
                _spectralB[353] = 0.000000d;
                _spectralB[354] = 0.000000d;
                _spectralB[355] = 0.000000d;
                _spectralB[356] = 0.000000d;
                _spectralB[357] = 0.000000d;
                _spectralB[358] = 0.000000d;
                _spectralB[359] = 0.000000d;
                _spectralB[360] = 0.000000d;
                _spectralB[361] = 0.000001d;
                _spectralB[362] = 0.000005d;
                _spectralB[363] = 0.000023d;
                _spectralB[364] = 0.000082d;
                _spectralB[365] = 0.000231d;
                _spectralB[366] = 0.000539d;
                _spectralB[367] = 0.001068d;
                _spectralB[368] = 0.001841d;
                _spectralB[369] = 0.002822d;
                _spectralB[370] = 0.003922d;

#pragma warning restore SA1512 // Single-line comments must not be followed by blank line
            }
        }
    }
}
