/*
 * LineTypeItem holds one linetype row: its name, its pattern strings and flags, and width and
 * taper values. Only Name and the width and taper properties raise change notifications through
 * SetProperty. DrawLineType paints a preview of the item's Pattern. It keeps only the digits,
 * commas and periods of the pattern and splits it on commas. It then walks the entries left to
 * right, drawing even positions as dashes and skipping odd positions as gaps until it reaches the
 * right margin.
 */
using Rhino.DocObjects;
using Rhino.UI;
using System;
using System.Collections.Generic;
using System.Text.RegularExpressions;
using Eto.Forms;
using Eto.Drawing;
using System.Globalization;
using System.Linq;
using Rhino.ApplicationSettings;
using Rhino;

namespace Commands.UI.DocumentProperties
{
  public class LineTypeItem : ViewModel
  {
    string m_name;
    public string Name
    {
      get => m_name;
      set
      {
        // SetProperty stores and notifies the raw value first, and the cleaned value then
        // overwrites the field without a second notification; " Dash, Dot " becomes "Dash Dot".
        if (SetProperty(value, ref m_name, nameof(Name)))
        {
          if (!string.IsNullOrEmpty(value))
          {
            var str = value.Replace(",", "").Trim();
            m_name = str;
          }
          else
          {
            m_name = value;
          }
        }
      }
    }
    public string PatternMm { get; set; }

    public string Pattern { get; set; }

    public string OriginalPattern { get; set; }

    public Linetype LineType { get; set; }

    public bool IsMillimeter { get; set; }

    public bool ConvertRequired { get; set; }

    public int LineTypeIndex { get; set; }

    public bool Import { get; set; }

    public bool NewLinetype { get; set; }

    public bool CanDelete { get; set; }

    private bool m_taper_enabled;
    private double m_taper_position;
    private double m_taper_end_width;
    private double m_width;
    private double m_taper_width;
    public double Width
    {
      get => m_width; set => SetProperty(value,ref m_width, nameof(Width));
    }

    public bool TaperEnabled
    {
      get => m_taper_enabled; set => SetProperty(value, ref m_taper_enabled, nameof(TaperEnabled));
    }

    public double TaperPosition
    {
      get => m_taper_position; set => SetProperty(value, ref m_taper_position, nameof(TaperPosition));
    }

    public double TaperWidth
    {
      get => m_taper_width; set => SetProperty(value, ref m_taper_width, nameof(TaperWidth));
    }

    public double TaperEndWidth
    {
      get => m_taper_end_width; set => SetProperty(value, ref m_taper_end_width, nameof(TaperEndWidth));
    }

    public UnitSystem WidthUnitSystem { get; set; }

  }
  class DrawLineType : Drawable
  {
    public DrawLineType(LineTypeItem lti)
    {
      LinetypeItem = lti;
      // Requests the first paint as soon as the item is attached.
      Invalidate();
    }
    private LineTypeItem LinetypeItem { get; }
    protected override void OnPaint(PaintEventArgs e)
    {
      if (LinetypeItem == null) return;
      

      var pen_color = ApplicationSettings.AppearanceSettings.GetPaintColor(PaintColor.TextEnabled).ToEto();
      var g = e.Graphics;
      RectangleF clip = g.ClipBounds;
      // LogicalPixelSize scales every pixel measure below; without a parent window it falls back
      // to 1.
      float pixel_tile = (float)(ParentWindow?.LogicalPixelSize ?? 1.0);
      Rectangle rect = new Rectangle(clip);
      // The rectangle is shrunk by one scaled pixel so its right and bottom edges fall inside the
      // clip.
      rect.Width = rect.Width - (int)pixel_tile;
      rect.Height = rect.Height - (int)pixel_tile;

      g.FillRectangle(Colors.White, clip);
      g.DrawRectangle(pen_color, rect);

      // At a scale of 2 the margin is 8 and the minimum gap is 2.
      int margin = Convert.ToInt16(4f * pixel_tile, CultureInfo.InvariantCulture);
      int min_gap = Convert.ToInt16(1f * pixel_tile, CultureInfo.InvariantCulture);
      int max_x = Convert.ToInt16(clip.Width - margin, CultureInfo.InvariantCulture);
      double ratio = ((float)g.PixelsPerPoint) * 6f;
      int y = (int)(clip.Height) / 2;
      int cnt;

      // The regex also removes signs and spaces, so "1, -0.5" becomes "1,0.5".
      var res = Regex.Replace(string.Format(LinetypeItem.Pattern, CultureInfo.InvariantCulture), @"[^\d,.]", "", RegexOptions.CultureInvariant);
      List<string> reslist = res.Split(',').ToList();

      int resCount = reslist.Count;
      int x = Convert.ToInt16(clip.X + margin, CultureInfo.InvariantCulture);
      // A pattern with no comma gives zero or one entry, which is drawn as a solid line.
      if (resCount <= 1)
      {
        g.DrawLine(new Pen(pen_color, (int)(pixel_tile)), new Point(x, y), new Point(max_x, y));
        return;
      }
      // The outer loop repeats the pattern until the right margin is reached, capped at 250
      // passes.
      for (cnt = 0; cnt < 250 && ((float)x) < max_x; cnt++)
      {
        for (int arrayPosition = 0; ((float)x) < max_x && arrayPosition < resCount; arrayPosition++)
        {
          if (x >= max_x)
            break;
          // An unparsable entry, such as the empty text between two adjacent commas, is skipped
          // but still counts toward the even and odd positions.
          if (!double.TryParse(reslist[arrayPosition].Trim(), NumberStyles.Number, CultureInfo.InvariantCulture, out double result))
            continue;

          // Values not in millimetres are treated as inches and converted, so 0.1 becomes 2.54.
          if (!LinetypeItem.IsMillimeter)
            result *= 25.4;

          double dash_length_t = ratio * result;

          // A zero entry still gets one pixel, so dots stay visible and x keeps advancing.
          if (Math.Abs(result) <= 0.0)
          {
            dash_length_t = 1;
          }

          int dash_length = (int)(dash_length_t);

          // A length below min_gap gets min_gap added; 0.4 truncates to 0 and becomes 1 at scale
          // 1.
          if (((int)dash_length_t) < min_gap)
          {
            dash_length += min_gap;
          }

          if (dash_length >= max_x)
          {
            dash_length = max_x;
          }

          // Even positions are dashes and odd positions are gaps, which only advance x.
          if (0 == (arrayPosition % 2))
          {
            g.DrawLine(new Pen(pen_color, (int)(pixel_tile)), new Point(x, y), new Point(x + dash_length, y));
          }

          x += dash_length;

        }
      }

    }
  }
}
