/*
 * Describes how a query view looks through nine optional appearance, color and font settings plus
 * per-measure colors keyed by measure spec. A null setting means unset, so two themes can be
 * intersected with & or layered with |, and Write stores only the settings that hold a value. The
 * With methods leave the theme they are called on unchanged and add colors to a copy made by the
 * copy constructor. Equality and the hash use the nine settings only, not the measure colors.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using Rhino.Runtime.Code.Display;
using Rhino.Runtime.Code.Serialization;

namespace Rhino.Runtime.Code.Execution.Profiling
{
  /// <summary>
  /// Class of variables that are used to theme a query view.
  /// </summary>
  public struct QueryViewTheme : ISerializable, IEquatable<QueryViewTheme>
  {
    /// <summary>
    /// Null in a default or Empty theme; every reader checks for that or goes through the copy
    /// constructor, which always creates a dictionary.
    /// </summary>
    private readonly Dictionary<MeasureSpec, Color> _measureColors;

    /// <inheritdoc />
    public QueryViewTheme(QueryViewTheme theme)
    {
      Appearance = theme.Appearance;
      CanvasColor = theme.CanvasColor;
      TextColor = theme.TextColor;
      GridColor = theme.GridColor;
      AxisFont = theme.AxisFont;
      AxisTextColor = theme.AxisTextColor;
      AxisTickColor = theme.AxisTickColor;
      AxisBorderColor = theme.AxisBorderColor;
      AxisBackgroundColor = theme.AxisBackgroundColor;
      // Copying an empty or missing source still yields a new dictionary, so the copy never shares
      // storage with the source.
      if (theme._measureColors == null || theme._measureColors.Any() == false)
      {
        _measureColors = new Dictionary<MeasureSpec, Color>();
      }
      else
      {
        _measureColors = new Dictionary<MeasureSpec, Color>(theme._measureColors);
      }
    }

    public static QueryViewTheme Empty { get; }

    public QueryViewTheme WithMeasureColor<TMeasure>(Color color) where TMeasure : IMeasure
    {
      // The measure is looked up by type in the profiler's measure registry; with no measure of
      // that type the theme comes back unchanged, and an existing color for that measure is
      // overwritten.
      var measure = RhinoCode.ProfilerQueries.Measures.Get<TMeasure>();
      if (measure != null)
      {
        var theme = new QueryViewTheme(this);
        theme._measureColors[measure.Id] = color;
        return theme;
      }

      return this;
    }

    public QueryViewTheme WithMeasureColor(MeasureSpec measureSpec, Color color)
    {
      // Unlike the generic overload, a spec that already has a color keeps it and the theme comes
      // back unchanged; a null spec is ignored the same way.
      if (measureSpec == null || (_measureColors != null && _measureColors.ContainsKey(measureSpec)))
      {
        return this;
      }

      var theme = new QueryViewTheme(this);
      theme._measureColors[measureSpec] = color;
      return theme;
    }

    public QueryViewTheme WithMeasureColors(IDictionary<MeasureSpec, Color> colors)
    {
      if (colors == null || colors.Any() == false)
      {
        return this;
      }

      var theme = new QueryViewTheme(this);
      foreach (var item in colors)
      {
        // Keys already in the theme win over incoming ones, so merging a red entry over an
        // existing blue one for the same spec keeps blue.
        if (theme._measureColors.ContainsKey(item.Key))
        {
          continue;
        }

        theme._measureColors[item.Key] = item.Value;
      }

      return theme;
    }

    public Color? GetMeasureColor<TMeasure>()
    {
      // The registry lookup is skipped when there are no colors; an unregistered measure and a
      // measure without a color both give null.
      if (_measureColors != null && _measureColors.Any())
      {
        var measure = RhinoCode.ProfilerQueries.Measures.Get<TMeasure>();
        if (measure != null && _measureColors.TryGetValue(measure.Id, out var color))
        {
          return color;
        }
      }

      return null;
    }

    public Appearance? Appearance { get; set; }

    public Color? CanvasColor { get; set; }
    public Color? TextColor { get; set; }
    public Color? GridColor { get; set; }

    public Font? AxisFont { get; set; }

    public Color? AxisTextColor { get; set; }
    public Color? AxisTickColor { get; set; }
    public Color? AxisBorderColor { get; set; }
    public Color? AxisBackgroundColor { get; set; }

    public static bool operator ==(QueryViewTheme l, QueryViewTheme r)
    {
      return l.Equals(r);
    }

    public static bool operator !=(QueryViewTheme l, QueryViewTheme r)
    {
      return !l.Equals(r);
    }

    public static QueryViewTheme operator &(QueryViewTheme l, QueryViewTheme r)
    {
      // Keeps a setting only where both sides agree: red with red stays red, while red with null
      // or red with blue becomes null. The result carries no measure colors.
      return new QueryViewTheme
      {
        Appearance = r.Appearance == l.Appearance ? l.Appearance : null,
        CanvasColor = r.CanvasColor == l.CanvasColor ? l.CanvasColor : null,
        TextColor = r.TextColor == l.TextColor ? l.TextColor : null,
        GridColor = r.GridColor == l.GridColor ? l.GridColor : null,
        AxisFont = r.AxisFont == l.AxisFont ? l.AxisFont : null,
        AxisTextColor = r.AxisTextColor == l.AxisTextColor ? l.AxisTextColor : null,
        AxisTickColor = r.AxisTickColor == l.AxisTickColor ? l.AxisTickColor : null,
        AxisBorderColor = r.AxisBorderColor == l.AxisBorderColor ? l.AxisBorderColor : null,
        AxisBackgroundColor = r.AxisBackgroundColor == l.AxisBackgroundColor ? l.AxisBackgroundColor : null
      };
    }

    public static QueryViewTheme operator |(QueryViewTheme l, QueryViewTheme r)
    {
      // Right-hand settings win and left-hand ones fill the gaps: with r.GridColor null and
      // l.GridColor blue the result is blue. No measure colors are carried over.
      return new QueryViewTheme
      {
        Appearance = r.Appearance ?? l.Appearance,
        TextColor = r.TextColor ?? l.TextColor,
        CanvasColor = r.CanvasColor ?? l.CanvasColor,
        GridColor = r.GridColor ?? l.GridColor,
        AxisFont = r.AxisFont ?? l.AxisFont,
        AxisTextColor = r.AxisTextColor ?? l.AxisTextColor,
        AxisTickColor = r.AxisTickColor ?? l.AxisTickColor,
        AxisBorderColor = r.AxisBorderColor ?? l.AxisBorderColor,
        AxisBackgroundColor = r.AxisBackgroundColor ?? l.AxisBackgroundColor,
      };
    }

    /// <inheritdoc />
    public bool Equals(QueryViewTheme other)
    {
      // Equality is decided by comparing the combined hashes of the nine settings.
      return GetHashCode() == other.GetHashCode();
    }

    /// <inheritdoc />
    public override bool Equals(object obj)
    {
      return obj is QueryViewTheme other && Equals(other);
    }

    /// <inheritdoc />
    public override int GetHashCode()
    {
      // Starts at 17 and folds each setting in as 23 * hash + its hash; a null setting adds 0, so
      // a null Appearance gives 391 after the first step. Overflow wraps because the block is
      // unchecked.
      var hash = 17;
      unchecked
      {
        hash = 23 * hash + Appearance.GetHashCode();
        hash = 23 * hash + CanvasColor.GetHashCode();
        hash = 23 * hash + TextColor.GetHashCode();
        hash = 23 * hash + GridColor.GetHashCode();
        hash = 23 * hash + AxisFont.GetHashCode();
        hash = 23 * hash + AxisTextColor.GetHashCode();
        hash = 23 * hash + AxisTickColor.GetHashCode();
        hash = 23 * hash + AxisBorderColor.GetHashCode();
        hash = 23 * hash + AxisBackgroundColor.GetHashCode();
      }

      return hash;
    }

    /// <inheritdoc />
    public void Read(IReader reader)
    {
      // Either key is accepted, with "appearance" tried first; Write emits "theme", so a written
      // theme reads back through the second key.
      if (reader.TryReadEnum<Display.Appearance>("appearance", out var appearance)
          || reader.TryReadEnum<Display.Appearance>("theme", out appearance))
      {
        Appearance = appearance;
      }

      // A missing key leaves the setting as it was, so reading into an existing theme overrides
      // only the settings the reader holds.
      if (reader.TryRead("canvasColor", out Color canvasColor))
      {
        CanvasColor = canvasColor;
      }

      if (reader.TryRead("textColor", out Color textColor))
      {
        TextColor = textColor;
      }

      if (reader.TryRead("gridColor", out Color gridColor))
      {
        GridColor = gridColor;
      }

      if (reader.TryRead("axisFont", out Display.Font axisFont))
      {
        AxisFont = axisFont;
      }

      if (reader.TryRead("axisTextColor", out Color axisTextColor))
      {
        AxisTextColor = axisTextColor;
      }

      if (reader.TryRead("axisTickColor", out Color axisTickColor))
      {
        AxisTickColor = axisTickColor;
      }

      if (reader.TryRead("axisBorderColor", out Color axisBorderColor))
      {
        AxisBorderColor = axisBorderColor;
      }

      if (reader.TryRead("axisBackgroundColor", out Color axisBackgroundColor))
      {
        AxisBackgroundColor = axisBackgroundColor;
      }
    }

    /// <inheritdoc />
    public void Write(IWriter writer)
    {
      // Only settings that hold a value are written, and measure colors are not written at all, so
      // they do not survive a write and read.
      if (Appearance.HasValue)
      {
        writer.WriteEnum("theme", Appearance.Value);
      }

      if (CanvasColor.HasValue)
      {
        writer.Write("canvasColor", CanvasColor.Value);
      }

      if (TextColor.HasValue)
      {
        writer.Write("textColor", TextColor.Value);
      }

      if (GridColor.HasValue)
      {
        writer.Write("gridColor", GridColor.Value);
      }

      if (AxisFont.HasValue)
      {
        writer.Write("axisFont", AxisFont.Value);
      }

      if (AxisTextColor.HasValue)
      {
        writer.Write("axisTextColor", AxisTextColor.Value);
      }

      if (AxisTickColor.HasValue)
      {
        writer.Write("axisTickColor", AxisTickColor.Value);
      }

      if (AxisBorderColor.HasValue)
      {
        writer.Write("axisBorderColor", AxisBorderColor.Value);
      }

      if (AxisBackgroundColor.HasValue)
      {
        writer.Write("axisBackgroundColor", AxisBackgroundColor.Value);
      }
    }
  }
}
