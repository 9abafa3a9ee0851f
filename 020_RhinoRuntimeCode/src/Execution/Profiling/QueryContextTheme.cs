/*
 * Holds optional styling values for profiler query views: an appearance, canvas, text and grid
 * colors, axis font and colors, and per-measure colors keyed by MeasureSpec. A null property means
 * unset. The | operator overlays one theme on another, & keeps only the values both themes share,
 * and Write and Read store and load only set values under fixed keys. Measure colors are added
 * through the With methods, which work on a copy of the theme and its dictionary rather than on
 * the original. Equality compares hash codes built from the nine styling properties only.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using Rhino.Runtime.Code.Display;
using Rhino.Runtime.Code.Environments;
using Rhino.Runtime.Code.Serialization;

namespace Rhino.Runtime.Code.Execution.Profiling
{
  public struct QueryContextTheme : IEquatable<QueryContextTheme>, ISerializable
  {
    /// <summary>
    /// Null in Empty and in other default-constructed values; the copy constructor always allocates
    /// it, so each With method fills a fresh dictionary.
    /// </summary>
    readonly Dictionary<MeasureSpec, Color> _measureColors;

    /// <summary>
    /// A default struct: every property null and no measure-color dictionary.
    /// </summary>
    public static QueryContextTheme Empty
    {
      get;
    } = new QueryContextTheme();

    public Appearance? Appearance
    {
      set;
      get;
    }

    public Color? CanvasColor
    {
      set;
      get;
    }

    public Color? TextColor
    {
      set;
      get;
    }

    public Color? GridColor
    {
      set;
      get;
    }

    public Font? AxisFont
    {
      set;
      get;
    }

    public Color? AxisTextColor
    {
      set;
      get;
    }

    public Color? AxisTickColor
    {
      set;
      get;
    }

    public Color? AxisBorderColor
    {
      set;
      get;
    }

    public Color? AxisBackgroundColor
    {
      set;
      get;
    }

    /// <summary>
    /// Looks the measure up by type and, when found, overwrites any color already stored for its
    /// id; an unknown measure returns this theme unchanged.
    /// </summary>
    public QueryContextTheme WithMeasureColor<TMeasure>(Color color)
      where TMeasure : IMeasure
    {
      var measure = RhinoCode.ProfilerQueries.Measures.Get<TMeasure>();
      if (null != measure)
      {
        var theme = new QueryContextTheme(this);
        theme._measureColors[measure.Id] = color;

        return theme;
      }

      return this;
    }

    /// <summary>
    /// Unlike the generic overload, an existing color for measureSpec is kept and this theme is
    /// returned as is; a null spec also returns this.
    /// </summary>
    public QueryContextTheme WithMeasureColor(MeasureSpec measureSpec, Color color)
    {
      if (null == measureSpec || (null != _measureColors && _measureColors.ContainsKey(measureSpec)))
        return this;

      var theme = new QueryContextTheme(this);
      theme._measureColors[measureSpec] = color;

      return theme;
    }

    /// <summary>
    /// Adds only keys not yet present, so existing colors win over incoming ones; null or empty
    /// input returns this without copying.
    /// </summary>
    public QueryContextTheme WithMeasureColors(IDictionary<MeasureSpec, Color> colors)
    {
      if (null == colors || !colors.Any())
        return this;

      var theme = new QueryContextTheme(this);
      foreach (var pair in colors)
      {
        if (!theme._measureColors.ContainsKey(pair.Key))
          theme._measureColors[pair.Key] = pair.Value;
      }

      return theme;
    }

    /// <summary>
    /// Returns null when no colors are stored, the measure type is unknown, or its id has no color.
    /// </summary>
    public Color? GetMeasureColor<TMeasure>()
    {
      if (null != _measureColors && _measureColors.Any())
      {
        var measure = RhinoCode.ProfilerQueries.Measures.Get<TMeasure>();
        if (null != measure && _measureColors.TryGetValue(measure.Id, out var color))
          return color;
      }

      return default(Color?);
    }

    #region Constructors

    /// <summary>
    /// Copies every styling value and builds an independent dictionary, so changing the new theme's
    /// measure colors never touches the source theme.
    /// </summary>
    public QueryContextTheme(QueryContextTheme theme) : this()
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

      if (null == theme._measureColors || !theme._measureColors.Any())
        _measureColors = new Dictionary<MeasureSpec, Color>();
      else
        _measureColors = new Dictionary<MeasureSpec, Color>(theme._measureColors);
    }
    #endregion

    #region operators
    public static bool operator ==(QueryContextTheme l, QueryContextTheme r)
    {
      return l.Equals(r);
    }

    public static bool operator !=(QueryContextTheme l, QueryContextTheme r)
    {
      return !l.Equals(r);
    }

    /// <summary>
    /// Keeps a value only where both sides agree and leaves it null otherwise; red with red gives
    /// red, red with blue gives null. Measure colors are not carried over.
    /// </summary>
    public static QueryContextTheme operator &(QueryContextTheme l, QueryContextTheme r)
    {
      var theme = new QueryContextTheme();

      theme.Appearance = r.Appearance == l.Appearance ? l.Appearance : theme.Appearance;
      theme.CanvasColor = r.CanvasColor == l.CanvasColor ? l.CanvasColor : theme.CanvasColor;
      theme.TextColor = r.TextColor == l.TextColor ? l.TextColor : theme.TextColor;
      theme.GridColor = r.GridColor == l.GridColor ? l.GridColor : theme.GridColor;

      theme.AxisFont = r.AxisFont == l.AxisFont ? l.AxisFont : theme.AxisFont;
      theme.AxisTextColor = r.AxisTextColor == l.AxisTextColor ? l.AxisTextColor : theme.AxisTextColor;
      theme.AxisTickColor = r.AxisTickColor == l.AxisTickColor ? l.AxisTickColor : theme.AxisTickColor;
      theme.AxisBorderColor = r.AxisBorderColor == l.AxisBorderColor ? l.AxisBorderColor : theme.AxisBorderColor;
      theme.AxisBackgroundColor = r.AxisBackgroundColor == l.AxisBackgroundColor ? l.AxisBackgroundColor : theme.AxisBackgroundColor;

      return theme;
    }

    /// <summary>
    /// The right side wins wherever it is set and the left fills the gaps; with r.TextColor null
    /// and l.TextColor blue, the result is blue. Measure colors are not carried over.
    /// </summary>
    public static QueryContextTheme operator |(QueryContextTheme l, QueryContextTheme r)
    {
      var theme = new QueryContextTheme();

      theme.Appearance = r.Appearance ?? l.Appearance;
      theme.TextColor = r.TextColor ?? l.TextColor;
      theme.CanvasColor = r.CanvasColor ?? l.CanvasColor;
      theme.GridColor = r.GridColor ?? l.GridColor;

      theme.AxisFont = r.AxisFont ?? l.AxisFont;
      theme.AxisTextColor = r.AxisTextColor ?? l.AxisTextColor;
      theme.AxisTickColor = r.AxisTickColor ?? l.AxisTickColor;
      theme.AxisBorderColor = r.AxisBorderColor ?? l.AxisBorderColor;
      theme.AxisBackgroundColor = r.AxisBackgroundColor ?? l.AxisBackgroundColor;

      return theme;
    }
    #endregion

    #region Overrides
    /// <summary>
    /// Two themes count as equal when their hash codes match; measure colors are not part of the
    /// hash.
    /// </summary>
    public bool Equals(QueryContextTheme other)
    {
      return GetHashCode() == other.GetHashCode();
    }
    public override bool Equals(object obj)
    {
      if (obj is QueryContextTheme other)
        return Equals(other);

      return false;
    }
    /// <summary>
    /// Folds the nine nullable values in with seed 17 and factor 23; unchecked lets the products
    /// wrap instead of throwing on overflow, and an unset value adds 0.
    /// </summary>
    public override int GetHashCode()
    {
      int hashCode = 17;

      unchecked
      {
        var coeficient = 23;

        hashCode = (hashCode * coeficient) + Appearance.GetHashCode();
        hashCode = (hashCode * coeficient) + CanvasColor.GetHashCode();
        hashCode = (hashCode * coeficient) + TextColor.GetHashCode();
        hashCode = (hashCode * coeficient) + GridColor.GetHashCode();

        hashCode = (hashCode * coeficient) + AxisFont.GetHashCode();
        hashCode = (hashCode * coeficient) + AxisTextColor.GetHashCode();
        hashCode = (hashCode * coeficient) + AxisTickColor.GetHashCode();
        hashCode = (hashCode * coeficient) + AxisBorderColor.GetHashCode();
        hashCode = (hashCode * coeficient) + AxisBackgroundColor.GetHashCode();
      }

      return hashCode;
    }
    #endregion

    #region ISerializable
    /// <summary>
    /// Keys absent from the reader leave the current value as it is. TextColor is read under the
    /// same key that Write stores it with.
    /// </summary>
    public void Read(IReader reader)
    {
      if (reader.TryReadEnum<Appearance>("appearance", out var appearance))
        Appearance = appearance;

      if (reader.TryRead<Color>("canvasColor", out var canvasColor))
        CanvasColor = canvasColor;

      if (reader.TryRead<Color>("textColor", out var textColor))
        TextColor = textColor;

      if (reader.TryRead<Color>("gridColor", out var gridColor))
        GridColor = gridColor;

      if (reader.TryRead<Font>("axisFont", out var axisFont))
        AxisFont = axisFont;

      if (reader.TryRead<Color>("axisTextColor", out var axisTextColor))
        AxisTextColor = axisTextColor;

      if (reader.TryRead<Color>("axisTickColor", out var axisTickColor))
        AxisTickColor = axisTickColor;

      if (reader.TryRead<Color>("axisBorderColor", out var axisBorderColor))
        AxisBorderColor = axisBorderColor;

      if (reader.TryRead<Color>("axisBackgroundColor", out var axisBackgroundColor))
        AxisBackgroundColor = axisBackgroundColor;
    }

    /// <summary>
    /// Unset values are omitted, so a later Read leaves the matching properties of the target as
    /// they were.
    /// </summary>
    public void Write(IWriter writer)
    {
      if (Appearance.HasValue)
        writer.WriteEnum("appearance", Appearance.Value);

      if (CanvasColor.HasValue)
        writer.Write("canvasColor", CanvasColor.Value);

      if (TextColor.HasValue)
        writer.Write("textColor", TextColor.Value);

      if (GridColor.HasValue)
        writer.Write("gridColor", GridColor.Value);

      if (AxisFont.HasValue)
        writer.Write("axisFont", AxisFont.Value);

      if (AxisTextColor.HasValue)
        writer.Write("axisTextColor", AxisTextColor.Value);

      if (AxisTickColor.HasValue)
        writer.Write("axisTickColor", AxisTickColor.Value);

      if (AxisBorderColor.HasValue)
        writer.Write("axisBorderColor", AxisBorderColor.Value);

      if (AxisBackgroundColor.HasValue)
        writer.Write("axisBackgroundColor", AxisBackgroundColor.Value);
    }
    #endregion
  }
}
