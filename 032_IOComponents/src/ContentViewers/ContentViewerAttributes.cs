using System;
using System.Drawing;
using System.Windows.Forms;
using Grasshopper.GUI;
using Grasshopper.GUI.Canvas;
using Grasshopper.Kernel;
using Grasshopper.Kernel.Attributes;

namespace IOComponents.ContentViewers
{
  /// <summary>
  /// Canvas attributes of the content viewer: a resizable capsule whose inner area, inset by the
  /// 6 px sizing border, is handed to the viewer's current preview container to draw into. The
  /// right mouse button goes to the container (to turn a render preview, for one).
  /// </summary>
  public class ContentViewerAttributes : GH_ResizableAttributes<ContentViewer>, IDisposable
  {
    public ContentViewerAttributes(ContentViewer owner) : base(owner)
    {
      Bounds = new RectangleF(Pivot, DefaultSize);
    }

    protected override Padding SizingBorders => new Padding(6);
    protected override Size MinimumSize => new Size(64, 64);
    /// <summary>
    /// The tile grows no larger than the viewer's bitmap size, so a preview is never stretched.
    /// </summary>
    protected override Size MaximumSize => new Size(Owner.MaxBitmapSize, Owner.MaxBitmapSize);
    protected Size DefaultSize => new Size(150, 150);

    protected override void Layout()
    {
      var bounds = GH_Convert.ToRectangle(new RectangleF(Pivot, Bounds.Size));

      // Without a container the tile keeps its size; otherwise the container decides.
      var layout_size = Owner.Container?.LayoutSize(bounds, MinimumSize, MaximumSize)
        ?? new SizeF(bounds.Width, bounds.Height);

      var box = new RectangleF(bounds.Location, layout_size);
      Bounds = box;

      box.Inflate(-6, -6);
      if (Owner.Container != null)
        Owner.Container.Region = box;
    }

    /// <summary>
    /// Drops what the container drew, so it draws its content again on the next paint.
    /// </summary>
    public void Invalidate()
    {
      Owner.Container?.Invalidate();
    }

    /// <summary>
    /// Draws the viewer's content into the region: the container's preview, a warning when it
    /// has none to show, and a plain tile while the viewer is locked or empty.
    /// </summary>
    public void RenderContent(Graphics graphics, RectangleF region, int alpha)
    {
      var container = Owner.Container;
      if (container == null || Owner.Locked)
      {
        using (var brush = new SolidBrush(Color.FromArgb(alpha, Color.WhiteSmoke)))
          graphics.FillRectangle(brush, region);
        return;
      }

      var saved = container.Region;
      container.Region = region;
      try
      {
        if (!container.Render(graphics, region, alpha))
          GH_PreviewContainer.RenderWarning(graphics, region, alpha);
      }
      finally
      {
        container.Region = saved;
      }
    }

    public override GH_ObjectResponse RespondToMouseDown(GH_Canvas sender, GH_CanvasMouseEvent e)
    {
      if (e.Button == MouseButtons.Right && Owner.Container?.RespondToMouseDown(sender, e) is GH_ObjectResponse response && response != GH_ObjectResponse.Ignore)
        return response;
      return base.RespondToMouseDown(sender, e);
    }

    public override GH_ObjectResponse RespondToMouseMove(GH_Canvas sender, GH_CanvasMouseEvent e)
    {
      if (e.Button == MouseButtons.Right && Owner.Container?.RespondToMouseMove(sender, e) is GH_ObjectResponse response && response != GH_ObjectResponse.Ignore)
        return response;
      return base.RespondToMouseMove(sender, e);
    }

    public override GH_ObjectResponse RespondToMouseUp(GH_Canvas sender, GH_CanvasMouseEvent e)
    {
      if (e.Button == MouseButtons.Right && Owner.Container?.RespondToMouseUp(sender, e) is GH_ObjectResponse response && response != GH_ObjectResponse.Ignore)
        return response;
      return base.RespondToMouseUp(sender, e);
    }

    public override void SetupTooltip(PointF point, GH_TooltipDisplayEventArgs e)
    {
      base.SetupTooltip(point, e);
      if (!Owner.Locked)
        Owner.Container?.SetupTooltip(point, e);
    }

    protected override void Render(GH_Canvas canvas, Graphics graphics, GH_CanvasChannel channel)
    {
      if (channel == GH_CanvasChannel.Wires)
      {
        if (Owner.SourceCount > 0)
          RenderIncomingWires(canvas.Painter, Owner.Sources, Owner.WireDisplay);
        return;
      }

      if (channel != GH_CanvasChannel.Objects)
        return;

      var bounds = Bounds;
      if (!canvas.Viewport.IsVisible(ref bounds, 10f))
        return;

      var palette = Owner.RuntimeMessageLevel == GH_RuntimeMessageLevel.Error ? GH_Palette.Error : GH_Palette.White;
      using (var capsule = GH_Capsule.CreateCapsule(GH_Convert.ToRectangle(Bounds), palette, 5, 30))
      {
        capsule.AddInputGrip(InputGrip.Y);
        capsule.AddOutputGrip(OutputGrip.Y);
        capsule.Render(graphics, Selected, Owner.Locked, true);
      }

      // Zoomed far out the inner preview fades away, leaving the capsule.
      var alpha = GH_Canvas.ZoomFadeLow;
      if (alpha > 0)
      {
        var region = Bounds;
        region.Inflate(-6, -6);
        RenderContent(graphics, region, alpha);
      }
    }

    /// <summary>
    /// The attributes hold nothing of their own to release; the viewer disposes its container.
    /// </summary>
    public void Dispose()
    {
    }
  }
}
