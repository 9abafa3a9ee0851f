/*
 * Draws small canvas preview tiles for plain Grasshopper data. Booleans get a green or red tile
 * with a tick, cross or True/False label, colours get a solid swatch, numbers get a grey shade,
 * and input with no real preview gets a centred warning icon. Each subclass overrides Render of
 * the shared GH_PreviewContainer base, which keeps the owner and the Region rectangle that the
 * owner's layout writes before drawing. Each subclass Render returns at once when alpha is zero or
 * below. Otherwise it paints with that alpha and ends with a drop shadow and a black outline
 * around Region.
 */
using System;
using System.Drawing;
using System.Drawing.Drawing2D;
using System.Drawing.Imaging;

using Grasshopper;
using Grasshopper.GUI;
using Grasshopper.GUI.Canvas;
using Grasshopper.Kernel;
using Grasshopper.Kernel.Types;

using Rhino;
using Rhino.Geometry;
using Rhino.Runtime;

using DrawingFont = System.Drawing.Font;

namespace IOComponents.Rhinoceros.Render
{
  ///<summary>
  /// A render content preview container that will NOT generate its own preview.
  /// It does not need the "content" either as it only renders a coloured true/false tile.
  /// </summary>
  public class GH_BooleanPreviewContainer : GH_PreviewContainer
  {
    private readonly GH_Boolean m_bool;

    public GH_BooleanPreviewContainer(IGH_ActiveObject owner, GH_Boolean boolean) : base(owner)
    {
      m_bool = boolean;
    }

    public override void Render(Graphics G, int alpha)
    {
      // Zero or negative alpha means the tile is fully faded out, so nothing is drawn, not even
      // the outline.
      if (alpha <= 0)
        return;

      // Scales alpha from 0–255 onto 0–1 so the shadow strength below follows the fade: alpha 255
      // gives a shadow value of 20, alpha 128 gives 10.
      double alpha_scalar = 0.00392156862745098 * alpha;

      // Render background.
      using (var background_brush = new SolidBrush(m_bool.Value ? Color.FromArgb(alpha, 0, 187, 0) : Color.FromArgb(alpha, 255, 55, 55)))
      {
        G.FillRectangle(background_brush, Region);
      }

      var text = string.Empty;
      const double font_size_low = 11.0;
      const double font_size_high = 18.0;
      // Font size is a tenth of the tile width clamped to 11–18: width 150 gives 15, width 64
      // gives 11 and width 256 gives 18.
      double font_size = Math.Min(Math.Max(Region.Size.Width / 10.0, font_size_low), font_size_high);

      var space_font = GH_FontServer.NewFont(GH_FontServer.StandardBold, (float)font_size);

      // Tiles under 80 pixels in either direction show a single tick or cross glyph, while larger
      // tiles spell out True or False.
      if (Region.Width < 80 || Region.Height < 80)
        text = m_bool.Value ? "✔" : "✖";
      else
        text = m_bool.Value ? "True" : "False";

      // The first transform element is the x scale factor; exactly 1 means an unzoomed canvas and
      // selects crisp text, while any other zoom selects smooth text.
      if (G.Transform.Elements[0].Equals(1.0f))
        G.TextRenderingHint = GH_TextRenderingConstants.GH_CrispText;
      else
        G.TextRenderingHint = GH_TextRenderingConstants.GH_SmoothText;

      using (var text_brush = new SolidBrush(Color.FromArgb(alpha, Color.White)))
        G.DrawString(text, space_font, text_brush, Region, GH_TextRenderingConstants.StringFormat(StringAlignment.Center, StringAlignment.Center));

      GH_GraphicsUtil.ShadowRectangle(G, Grasshopper.Kernel.GH_Convert.ToRectangle(Region), 15, (int)(20.0 * alpha_scalar));
      using (var region_pen = new Pen(Color.FromArgb(alpha, Color.Black)))
        G.DrawRectangle(region_pen, Region.X, Region.Y, Region.Width, Region.Height);
    }
  }

  public class GH_ColorPreviewContainer : GH_PreviewContainer
  {
    private readonly GH_Colour m_color;

    public GH_ColorPreviewContainer(IGH_ActiveObject owner, GH_Colour color) : base(owner)
    {
      m_color = color;
    }

    public override void Render(Graphics G, int alpha)
    {
      if (alpha <= 0)
        return;

      double alpha_scalar = 0.00392156862745098 * alpha;

      // Render background.
      using (var background_brush = new SolidBrush(Color.FromArgb(alpha, m_color.Value)))
        G.FillRectangle(background_brush, Region);

      GH_GraphicsUtil.ShadowRectangle(G, Grasshopper.Kernel.GH_Convert.ToRectangle(Region), 15, (int)(20.0 * alpha_scalar));
      using (var region_pen = new Pen(Color.FromArgb(alpha, Color.Black)))
        G.DrawRectangle(region_pen, Region.X, Region.Y, Region.Width, Region.Height);
    }
  }

  ///<summary>
  /// A render content preview container that will NOT generate its own preview, and
  /// not change based on any data passed to it.
  /// It does not need the "content" either as it only renders a warning bitmap.
  /// This is used currently when you pass a GH Geometry in to the preview.
  /// </summary>
  public class GH_NullPreviewContainer : GH_PreviewContainer
  {
    public GH_NullPreviewContainer(IGH_ActiveObject owner) : base(owner) { }

    public override void Render(Graphics G, int alpha)
    {
      if (alpha <= 0)
        return;

      double alpha_scalar = 0.00392156862745098 * alpha;

      // Centre of the region, rounded to whole pixels, anchors a 40 by 40 box for the warning
      // icon.
      int centerX = Convert.ToInt32(0.5 * (Region.Left + Region.Right));
      int centerY = Convert.ToInt32(0.5 * (Region.Top + Region.Bottom));

      var image_region = Rectangle.FromLTRB(centerX - 20, centerY - 20, centerX + 20, centerY + 20);
      // Clipping to the region keeps the icon inside tiles smaller than 40 pixels; in a 30-pixel
      // tile the box shrinks to the overlap and the whole image is squeezed into it.
      image_region = Rectangle.Intersect(image_region, Grasshopper.Kernel.GH_Convert.ToRectangle(Region));

      // The previous interpolation mode is saved and restored after drawing, so the shared
      // Graphics keeps its state for the rest of the canvas.
      var current_mode = G.InterpolationMode;
      G.InterpolationMode = InterpolationMode.HighQualityBicubic;

      // Matrix33 multiplies the image's alpha channel, so alpha 255 draws the icon opaque and 128
      // draws it about half transparent.
      var matrix = new ColorMatrix { Matrix33 = (float)(alpha / 255f) };
      using (var image_attributes =  new ImageAttributes())
      {
        image_attributes.SetColorMatrix(matrix);
        G.DrawImage(Grasshopper.My.Resources.Res_SignalIcons.Warning_40x40,
          image_region,
          0, 0,
          Grasshopper.My.Resources.Res_SignalIcons.Warning_40x40.Width, Grasshopper.My.Resources.Res_SignalIcons.Warning_40x40.Height,
          GraphicsUnit.Pixel, image_attributes);
      }

      G.InterpolationMode = current_mode;

      GH_GraphicsUtil.ShadowRectangle(G, Grasshopper.Kernel.GH_Convert.ToRectangle(Region), 15, (int)(20.0 * alpha_scalar));
      using (var region_pen = new Pen(Color.FromArgb(alpha, Color.Black)))
        G.DrawRectangle(region_pen, Region.X, Region.Y, Region.Width, Region.Height);
    }
  }

  public class GH_NumberPreviewContainer : GH_PreviewContainer
  {
    private readonly GH_Number m_number;

    public GH_NumberPreviewContainer(IGH_ActiveObject owner, GH_Number number) : base(owner)
    {
      m_number = number;
    }

    public override void Render(Graphics G, int alpha)
    {
      if (alpha <= 0)
        return;

      double alpha_scalar = 0.00392156862745098 * alpha;

      // The number is read as a 0–1 brightness: 0.5 gives 127 because the cast truncates 127.5,
      // 2.0 clamps to 255 and any negative value clamps to 0.
      int val = RhinoMath.Clamp((int)(m_number.Value * 255.0), 0, 255);
      using (var background_brush = new SolidBrush(Color.FromArgb(alpha, val, val, val)))
        G.FillRectangle(background_brush, Region);

      GH_GraphicsUtil.ShadowRectangle(G, Grasshopper.Kernel.GH_Convert.ToRectangle(Region), 15, (int)(20.0 * alpha_scalar));
      using (var region_pen = new Pen(Color.FromArgb(alpha, Color.Black)))
        G.DrawRectangle(region_pen, Region.X, Region.Y, Region.Width, Region.Height);
    }
  }

  /// <summary>
  /// Base container that draws nothing itself and answers every mouse and key event with Ignore, so
  /// the canvas attributes fall back to their default handling.
  /// </summary>
  public class GH_PreviewContainer : IGH_ResponsiveObject, IDisposable
  {
    protected readonly IGH_ActiveObject m_owner;

    /// <summary>
    /// Preview rectangle in canvas coordinates, written by the owner's layout; it is Empty until
    /// the first layout.
    /// </summary>
    private RectangleF m_region = RectangleF.Empty;

    public GH_PreviewContainer(IGH_ActiveObject owner)
    {
      m_owner = owner;
    }

    public RectangleF Region
    {
      get => m_region;
      set
      {
        if (value == m_region)
          return;

        m_region = value;
      }
    }

    public virtual GH_ObjectResponse RespondToMouseMove(GH_Canvas sender, GH_CanvasMouseEvent e)
    {
      return GH_ObjectResponse.Ignore;
    }

    public virtual GH_ObjectResponse RespondToMouseDown(GH_Canvas sender, GH_CanvasMouseEvent e)
    {
      return GH_ObjectResponse.Ignore;
    }

    public virtual GH_ObjectResponse RespondToMouseUp(GH_Canvas sender, GH_CanvasMouseEvent e)
    {
      return GH_ObjectResponse.Ignore;
    }

    public virtual GH_ObjectResponse RespondToMouseDoubleClick(GH_Canvas sender, GH_CanvasMouseEvent e)
    {
      return GH_ObjectResponse.Ignore;
    }

    public virtual GH_ObjectResponse RespondToKeyDown(GH_Canvas sender, System.Windows.Forms.KeyEventArgs e)
    {
      return GH_ObjectResponse.Ignore;
    }

    public virtual GH_ObjectResponse RespondToKeyUp(GH_Canvas sender, System.Windows.Forms.KeyEventArgs e)
    {
      return GH_ObjectResponse.Ignore;
    }

    public virtual SizeF LayoutSize(RectangleF box, Size minSize, Size maxSize)
    {
      // Width is clamped to maxSize and then raised to minSize, so minSize wins if the two
      // conflict; a 300-wide box with limits 64 and 256 yields 256 by 256.
      float width = Math.Max(Math.Min(box.Width, maxSize.Width), minSize.Width);

      // Return a square region for preview clamped to the provided constraints.
      return new SizeF(width, width);
    }

    /// <summary>
    /// Empty here; subclasses paint inside Region.
    /// </summary>
    public virtual void Render(Graphics G, int alpha)
    {
    }

    /// <summary>
    /// Nothing to release in the base; the owning parameter calls this whenever it replaces or
    /// clears its container.
    /// </summary>
    public virtual void Dispose()
    {
    }
  }
}
