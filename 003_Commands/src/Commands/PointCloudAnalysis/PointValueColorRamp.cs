/*
 * Turns a normalized position into a colour for each ramp type. ColorAt clamps the position,
 * optionally inverts it and bands it into steps. It then converts a hue for the two hue-based
 * ramps, or interpolates linearly between fixed colour stops for the rest. IsAbsolute,
 * AbsoluteDomain and IsCyclic tell callers which ramps map a fixed value domain instead of the
 * user's range, and which of them wrap around. DisplayName supplies the labels listed in the
 * dialog.
 */
using System;
using System.Drawing;
using Rhino;
using Rhino.Geometry;

namespace Commands.Commands.PointCloudAnalysis
{
  /// <summary>
  /// Color ramps for point cloud point values.
  /// </summary>
  public static class PointValueColorRamp
  {
    /// <summary>
    /// The color of the ramp at a normalized position. The position is clamped to [0,1],
    /// optionally inverted, and optionally quantized into banded steps.
    /// </summary>
    public static Color ColorAt(PointValueColorRampType type, double t, bool invert, int steps = 0)
    {
      // Clamping first keeps inversion and banding inside [0,1].
      t = RhinoMath.Clamp(t, 0.0, 1.0);
      if (invert)
        t = 1.0 - t;

      if (steps >= 2)
      {
        // Bands cover both ends of the ramp. With steps 4, t = 0.6 gives band 2 and t = 2/3. With
        // t = 1 the band is 4, which is pulled back to 3, so t = 1. A steps value of 0 or 1 leaves
        // t continuous.
        var band = (int)(t * steps);
        if (band >= steps)
          band = steps - 1;
        t = band / (double)(steps - 1);
      }

      // The RGB of hue and hue + 360 is the same color, so the hue based ramps are
      // cyclic: t = 0 and t = 1 resolve to the same color.
      if (type == PointValueColorRampType.Hsv ||
          type == PointValueColorRampType.DipDirection)
      {
        // FromHsv wraps a hue of 360 back to 0, so t = 1 gives the same red as t = 0.
        return FromHsv(t * 360.0, 1.0, 1.0);
      }

      return SampleStops(t, StopsFor(type));
    }

    /// <summary>
    /// True if the ramp is defined over fixed/physical units rather than the point value range.
    /// </summary>
    public static bool IsAbsolute(PointValueColorRampType type)
    {
      switch (type)
      {
        // These four ramps have their own fixed domains, and the model maps values into those
        // domains shifted by Shift instead of using ValueRange.
        case PointValueColorRampType.Dip:
        case PointValueColorRampType.DipDirection:
        case PointValueColorRampType.Hsv:
        case PointValueColorRampType.Intensity:
          return true;
        default:
          return false;
      }
    }

    /// <summary>
    /// The domain of an <see cref="IsAbsolute"/> ramp, independent of the point value range.
    /// </summary>
    public static Interval AbsoluteDomain(PointValueColorRampType type)
    {
      switch (type)
      {
        // Intensity uses the grayscale stops over [0,1]. Dip spans 0..90, and DipDirection and Hsv
        // span 0..360.
        case PointValueColorRampType.Intensity:
          return new Interval(0.0, 1.0);
        case PointValueColorRampType.Dip:
          return new Interval(0.0, 90.0);
        case PointValueColorRampType.DipDirection:
          return new Interval(0.0, 360.0);
        case PointValueColorRampType.Hsv:
          return new Interval(0.0, 360.0);
        default:
          return new Interval(0.0, 1.0);
      }
    }

    /// <summary>
    /// For these ramps the caller keeps only the fractional part of t, so values beyond the domain
    /// repeat the ramp.
    /// </summary>
    public static bool IsCyclic(PointValueColorRampType type)
    {
      return type == PointValueColorRampType.DipDirection ||
             type == PointValueColorRampType.Hsv;
    }

    public static string DisplayName(PointValueColorRampType type)
    {
      switch (type)
      {
        case PointValueColorRampType.BlueGreenYellowRed:
          return "Blue > Green > Yellow > Red";
        case PointValueColorRampType.BlueWhiteRed:
          return "Blue > White > Red";
        case PointValueColorRampType.BrownYellow:
          return "Brown > Yellow";
        case PointValueColorRampType.Cividis:
          return "Cividis";
        case PointValueColorRampType.Dip:
          return "Dip [0-90]";
        case PointValueColorRampType.DipDirection:
          return "Dip direction (repeat) [0-360]";
        case PointValueColorRampType.Grayscale:
          return "Grey";
        case PointValueColorRampType.Hsv:
          return "HSV angle [0-360]";
        case PointValueColorRampType.HighContrast:
          return "High contrast";
        case PointValueColorRampType.Intensity:
          return "Intensity [0-1]";
        default:
          // Types without a label show their enum name.
          return type.ToString();
      }
    }

    /// <summary>
    /// SampleStops needs positions in ascending order within [0,1], with the first at 0 and the
    /// last at 1.
    /// </summary>
    readonly struct Stop
    {
      public readonly double Position;
      public readonly Color Color;

      public Stop(double position, int r, int g, int b)
      {
        Position = position;
        Color = Color.FromArgb(r, g, b);
      }
    }

    static readonly Stop[] s_grayscale =
    {
      new Stop(0.0, 0, 0, 0),
      new Stop(1.0, 255, 255, 255)
    };

    static readonly Stop[] s_blueGreenYellowRed =
    {
      new Stop(0.0, 0, 0, 255),
      new Stop(1.0 / 3.0, 0, 255, 0),
      new Stop(2.0 / 3.0, 255, 255, 0),
      new Stop(1.0, 255, 0, 0)
    };

    static readonly Stop[] s_blueWhiteRed =
    {
      new Stop(0.0, 0, 0, 255),
      new Stop(0.5, 255, 255, 255),
      new Stop(1.0, 255, 0, 0)
    };

    static readonly Stop[] s_brownYellow =
    {
      new Stop(0.0, 102, 51, 0),
      new Stop(1.0, 255, 255, 0)
    };

    static readonly Stop[] s_cividis =
    {
      new Stop(0.00, 0, 32, 76),
      new Stop(0.25, 47, 68, 108),
      new Stop(0.50, 102, 105, 111),
      new Stop(0.75, 153, 140, 89),
      new Stop(1.00, 255, 234, 70)
    };

    static readonly Stop[] s_dip =
    {
      new Stop(0.0, 0, 200, 0),
      new Stop(0.5, 255, 255, 0),
      new Stop(1.0, 255, 0, 0)
    };

    static readonly Stop[] s_highContrast =
    {
      new Stop(0.0, 0, 0, 255),
      new Stop(0.2, 0, 255, 255),
      new Stop(0.4, 0, 255, 0),
      new Stop(0.6, 255, 255, 0),
      new Stop(0.8, 255, 0, 0),
      new Stop(1.0, 255, 0, 255)
    };

    /// <summary>
    /// Intensity shares the grayscale stops, and any type without its own table falls back to blue,
    /// green, yellow, red.
    /// </summary>
    static Stop[] StopsFor(PointValueColorRampType type)
    {
      switch (type)
      {
        case PointValueColorRampType.BlueWhiteRed:
          return s_blueWhiteRed;
        case PointValueColorRampType.BrownYellow:
          return s_brownYellow;
        case PointValueColorRampType.Cividis:
          return s_cividis;
        case PointValueColorRampType.Dip:
          return s_dip;
        case PointValueColorRampType.Grayscale:
        case PointValueColorRampType.Intensity:
          return s_grayscale;
        case PointValueColorRampType.HighContrast:
          return s_highContrast;
        case PointValueColorRampType.BlueGreenYellowRed:
        default:
          return s_blueGreenYellowRed;
      }
    }

    /// <summary>
    /// A linear scan finds the first stop at or past t and blends it with the stop before it. For
    /// example, blue, green, yellow, red at t = 0.5 lies halfway between green (1/3) and yellow
    /// (2/3), which gives (128, 255, 0).
    /// </summary>
    static Color SampleStops(double t, Stop[] stops)
    {
      if (stops.Length == 1 || t <= stops[0].Position)
        return stops[0].Color;

      if (t >= stops[stops.Length - 1].Position)
        return stops[stops.Length - 1].Color;

      for (var i = 1; i < stops.Length; i++)
      {
        if (t <= stops[i].Position)
        {
          var span = stops[i].Position - stops[i - 1].Position;
          // Two stops at the same position would make the span zero, so the earlier colour is
          // taken instead of dividing by zero.
          var local = span <= 0.0 ? 0.0 : (t - stops[i - 1].Position) / span;
          return Lerp(stops[i - 1].Color, stops[i].Color, local);
        }
      }

      return stops[stops.Length - 1].Color;
    }

    static Color Lerp(Color a, Color b, double t)
    {
      var r = (int)Math.Round(a.R + (b.R - a.R) * t);
      var g = (int)Math.Round(a.G + (b.G - a.G) * t);
      var b2 = (int)Math.Round(a.B + (b.B - a.B) * t);
      // The clamps keep each channel in 0..255 even if t falls outside [0,1].
      return Color.FromArgb(RhinoMath.Clamp(r, 0, 255), RhinoMath.Clamp(g, 0, 255), RhinoMath.Clamp(b2, 0, 255));
    }

    static Color FromHsv(double hue, double saturation, double value)
    {
      // The C# % operator keeps the sign of the dividend, so negative hues need 360 added to land
      // in [0,360).
      hue %= 360.0;
      if (hue < 0.0)
        hue += 360.0;

      var chroma = value * saturation;
      // This is the standard chroma conversion. At hue 90 with full saturation and value, x = 1 -
      // |1.5 - 1| = 0.5, so r = 0.5 and g = 1, which gives (128, 255, 0).
      var x = chroma * (1.0 - Math.Abs((hue / 60.0) % 2.0 - 1.0));
      var m = value - chroma;

      double r, g, b;
      if (hue < 60) { r = chroma; g = x; b = 0; }
      else if (hue < 120) { r = x; g = chroma; b = 0; }
      else if (hue < 180) { r = 0; g = chroma; b = x; }
      else if (hue < 240) { r = 0; g = x; b = chroma; }
      else if (hue < 300) { r = x; g = 0; b = chroma; }
      else { r = chroma; g = 0; b = x; }

      return Color.FromArgb(
        (int)Math.Round((r + m) * 255.0),
        (int)Math.Round((g + m) * 255.0),
        (int)Math.Round((b + m) * 255.0));
    }
  }
}
