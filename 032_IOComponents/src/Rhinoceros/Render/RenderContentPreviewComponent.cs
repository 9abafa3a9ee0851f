/*
 * Shows a resizable Grasshopper parameter as a preview tile for the first usable item of its
 * input. When data arrives, OnVolatileDataCollected picks a preview container by item type and
 * stores it through the Container property, which disposes the previous container and re-runs
 * layout. The attributes class sizes the square tile from the container, writes the inner region
 * back to it, draws the capsule and forwards right-button mouse events to the container. For
 * render content, the parameter listens to a global preview-rendered event while it is in a
 * document and unlocked. It hands matching bitmaps to its container and then schedules a canvas
 * redraw.
 */
using System;
using System.Linq;
using Grasshopper.Kernel;
using System.Drawing;
using System.Windows.Forms;

using Rhino.UI;
using Rhino.Display;
using Rhino.Render;

using Grasshopper.Kernel.Types;
using Grasshopper.GUI;
using Grasshopper.GUI.Canvas;
using Grasshopper.Kernel.Attributes;
using Grasshopper;
using Grasshopper.Rhinoceros.Render;

namespace IOComponents.Rhinoceros.Render
{
  class RenderContentPreviewAttributes : GH_ResizableAttributes<Component_RenderContentPreview>
  {
    public RenderContentPreviewAttributes(Component_RenderContentPreview owner) : base(owner)
    {
      // Starts at 150 by 150 at the pivot; Layout then adjusts the size to what the container
      // prefers.
      Bounds = new RectangleF(Pivot, DefaultSize);
    }

    /// <summary>
    /// The 6-pixel sizing border matches the inset that Layout and Render strip from Bounds to get
    /// the preview area.
    /// </summary>
    protected override Padding SizingBorders => new Padding(6);
    protected override Size MinimumSize => new Size(64, 64);
    protected override Size MaximumSize => new Size(Owner.MaxBitmapSize, Owner.MaxBitmapSize);
    protected Size DefaultSize => new Size(150, 150);

    protected override void Layout()
    {
      var bounds = Bounds;
      bounds.Location = Pivot;
      // Rounding to whole pixels before layout keeps the tile and its inset region pixel-aligned.
      bounds = GH_Convert.ToRectangle(bounds);

      // Without a container the current size is kept; with one, LayoutSize yields a square clamped
      // to 64–256.
      var layout_size = Owner.Container?.LayoutSize(bounds, MinimumSize, MaximumSize)
        ?? new SizeF(bounds.Width, bounds.Height);

      bounds.Width = layout_size.Width;
      bounds.Height = layout_size.Height;
      Bounds = bounds;

      // Example: a 150 by 150 tile gives the container a 138 by 138 region offset 6 pixels from
      // each edge.
      bounds.Inflate(-6, -6); // remove border for preview region
      if (Owner.Container != null)
        Owner.Container.Region = bounds;
    }

    public override GH_ObjectResponse RespondToMouseDown(GH_Canvas sender, GH_CanvasMouseEvent e)
    {
      // Only right-button events reach the container. A Handled reply stops here, while Ignore,
      // any other reply or a missing container falls through to the default resizable behaviour.
      if (e.Button == MouseButtons.Right)
      {
        GH_ObjectResponse? result = Owner.Container?.RespondToMouseDown(sender, e);
        switch (result)
        {
          case GH_ObjectResponse.Ignore:
            return base.RespondToMouseDown(sender, e);
          case GH_ObjectResponse.Handled:
            return GH_ObjectResponse.Handled;
        }
      }

      return base.RespondToMouseDown(sender, e);
    }

    public override GH_ObjectResponse RespondToMouseMove(GH_Canvas sender, GH_CanvasMouseEvent e)
    {
      if (e.Button == MouseButtons.Right)
      {
        GH_ObjectResponse? result = Owner.Container?.RespondToMouseMove(sender, e);
        switch (result)
        {
          case GH_ObjectResponse.Ignore:
            return base.RespondToMouseMove(sender, e);
          // When the container answers Release, the canvas is refreshed before the release is
          // passed on.
          case GH_ObjectResponse.Release:
            sender.Refresh();
            return GH_ObjectResponse.Release;
        }
      }

      return base.RespondToMouseMove(sender, e);
    }

    public override GH_ObjectResponse RespondToMouseUp(GH_Canvas sender, GH_CanvasMouseEvent e)
    {
      if (e.Button == MouseButtons.Right)
      {
        GH_ObjectResponse? result = Owner.Container?.RespondToMouseUp(sender, e);
        switch (result)
        {
          case GH_ObjectResponse.Ignore:
            return base.RespondToMouseUp(sender, e);
          // A Capture reply from the container is passed on unchanged instead of running the
          // default handling.
          case GH_ObjectResponse.Capture:
            return GH_ObjectResponse.Capture;
        }
      }

      return base.RespondToMouseUp(sender, e);
    }

    protected override void Render(GH_Canvas canvas, Graphics graphics, GH_CanvasChannel channel)
    {
      // The wire pass draws only the incoming wires and then returns, so the tile itself is
      // painted only on the object pass.
      if (Owner is not null && channel == GH_CanvasChannel.Wires)
      {
        if (Owner.SourceCount > 0)
          RenderIncomingWires(canvas.Painter, Owner.Sources, Owner.WireDisplay);
        return;
      }

      if (channel != GH_CanvasChannel.Objects)
        return;

      var bounds = Bounds;
      // Skips drawing when the tile, padded by a 10-unit margin, lies outside the visible
      // viewport.
      if (!canvas.Viewport.IsVisible(ref bounds, 10f))
        return;

      GH_Capsule capsule;
      // A runtime error, such as the one OnVolatileDataCollected reports on an exception, switches
      // the capsule to the error palette.
      if (Owner.RuntimeMessageLevel == GH_RuntimeMessageLevel.Error)
      {
        capsule = GH_Capsule.CreateCapsule(Bounds, GH_Palette.Error, 5, 30);
      }
      else
      {
        capsule = GH_Capsule.CreateCapsule(Bounds, GH_Palette.White, 5, 30);
      }

      capsule.AddInputGrip(InputGrip.Y);
      capsule.AddOutputGrip(OutputGrip.Y);
      capsule.Render(graphics, Selected, Owner.Locked, true);
      capsule.Dispose(); // GH_Capsule does not own the Palette used, do not dispose of that

      // This value is the alpha for all preview content; at 0 or below only the capsule is drawn.
      var zoom_fade_low = GH_Canvas.ZoomFadeLow;
      if (zoom_fade_low > 0)
      {
        if (Owner.Container != null && !Owner.Locked)
        {
          // Render transparent background
          var texture_slot = Owner.Container as GH_TextureSlotPreviewContainer;
          // A checkerboard goes behind previews that may be transparent: the warning icon, and a
          // texture slot that has a texture but is disabled and has no colour.
          if (Owner.Container is GH_NullPreviewContainer ||
              (texture_slot is not null && texture_slot.TextureSlot.Texture != null &&
               texture_slot.TextureSlot.Enabled == false && texture_slot.TextureSlot.Color == null))
          {
            var render_rect = Grasshopper.Kernel.GH_Convert.ToRectangle(Bounds);
            render_rect.Inflate(-6, -6);
            var texture_offset_x = Convert.ToInt32(0.5 * (render_rect.Left + render_rect.Right));
            var texture_offset_y = Convert.ToInt32(0.5 * (render_rect.Top + render_rect.Bottom));
            using (var background_brush = new TextureBrush(Grasshopper.My.Resources.Res_GUI.Alpha_Background_20x20, System.Drawing.Drawing2D.WrapMode.Tile))
            {
              // Anchoring the pattern at the region centre and scaling it by the inverse zoom
              // keeps the checker squares a fixed screen size and moving with the tile.
              background_brush.TranslateTransform(texture_offset_x, texture_offset_y);
              background_brush.ScaleTransform(canvas.Viewport.ZoomInverse, canvas.Viewport.ZoomInverse);
              graphics.FillRectangle(background_brush, render_rect);
            }
          }

          Owner.Container.Render(graphics, zoom_fade_low);
        }
        else
        {
          // With no container, or while locked, a default background fills the inner area instead
          // of any preview.
          var fill_region = Bounds;
          fill_region.Inflate(-6, -6);
          GH_RenderContentPreviewContainer.Render_Background(graphics, fill_region, zoom_fade_low);
        }
      }
    }
  }

  public class Component_RenderContentPreview : GH_Param<IGH_Goo>
  {
    private GH_PreviewContainer m_container;
    /// <summary>
    /// Preview rotation carried across data refreshes: ClearData reads it from the current
    /// appearance and each new render content container starts from it.
    /// </summary>
    private Rhino.Geometry.Vector2d Rotation = new(0.5, 0.5);

    public Component_RenderContentPreview() : base(new GH_InstanceDescription("Render Content Preview", "Preview", "Render Content Preview", ModuleOptions.ComponentsCategory, ModuleOptions.MaterialsSubcategory))
    {
    }

    protected override IGH_Goo InstantiateT()
    {
      // We do not want any input data. THIS IS A PREVIEW ONLY.
      return null;
    }

    public override void CreateAttributes()
    {
      m_attributes = new RenderContentPreviewAttributes(this);
    }

    public override bool Locked
    {
      get => base.Locked;
      set
      {
        // Handlers change only when the lock state actually flips: locking detaches from the
        // preview event and unlocking reattaches.
        if (base.Locked == value)
          return;

        base.Locked = value;
        if (value)
          DisablePreviewHandlers();
        else
          EnablePreviewHandlers();
      }
    }

    public override void AddedToDocument(GH_Document document)
    {
      base.AddedToDocument(document);
      EnablePreviewHandlers();
    }

    public override void RemovedFromDocument(GH_Document document)
    {
      DisablePreviewHandlers();
      base.RemovedFromDocument(document);
    }

    /// <summary>
    /// The document context has changed - this will attach or detach the preview handlers.
    /// </summary>
    public override void DocumentContextChanged(GH_Document document, GH_DocumentContext context)
    {
      // Contexts not listed here leave the handlers as they are.
      switch (context)
      {
        case GH_DocumentContext.Loaded:
        case GH_DocumentContext.Open:
        case GH_DocumentContext.Unlock:
          EnablePreviewHandlers();
          break;
        case GH_DocumentContext.Unloaded:
        case GH_DocumentContext.Close:
        case GH_DocumentContext.Lock:
          DisablePreviewHandlers();
          break;
      }
    }

    protected void EnablePreviewHandlers()
    {
      // A locked parameter never listens, so every enable path does nothing until it is unlocked.
      if (Locked)
        return;

      AddPreviewHandlers();
    }
    protected void DisablePreviewHandlers()
    {
      RemovePreviewHandlers();
    }

    protected virtual void AddPreviewHandlers()
    {
      // Remove before we add in case we call this twice else it would mean the
      // event handlers get added twice. We don't want this or
      // we will have the event called twice with the each event handler once.
      RemovePreviewHandlers();
      // The event is static on RenderContent, so every rendered preview in the application arrives
      // here and has to be filtered in PreviewRendered.
      RenderContent.PreviewRendered += PreviewRendered;
    }

    protected virtual void RemovePreviewHandlers()
    {
      RenderContent.PreviewRendered -= PreviewRendered;
    }

    /// <summary>
    /// Only a render content container whose job signature Compare reports as matching takes the
    /// bitmap; a null signature gives a null result, so the event is ignored.
    /// </summary>
    private void PreviewRendered(object sender, PreviewRenderedEventArgs e)
    {
      var container = Container as GH_RenderContentPreviewContainer;
      if (container is not null)
      {
        bool? result = container.PreviewJobSignature?.Compare(e.PreviewJobSignature);
        if (result is true)
        {
          container.PreviewBitmap = e.Bitmap;
          // The redraw is scheduled with a delay of 5, and only when the active canvas shows this
          // parameter's document.
          if (Instances.ActiveCanvas.Document == OnPingDocument())
            Instances.ActiveCanvas.ScheduleRegen(5);
        }
      }
    }

    internal GH_PreviewContainer Container
    {
      get => m_container;
      set
      {
        // Reassigning the same instance does nothing; otherwise the old container is disposed
        // before the swap and the tile is laid out again for the new one.
        if (value == m_container)
          return;

        m_container?.Dispose();
        m_container = value;

        Attributes.PerformLayout();
      }
    }

    protected override System.Drawing.Bitmap Icon => Properties.Resources.RenderContentPreview_24x24;
    public override GH_Exposure Exposure => GH_Exposure.primary;
    public override Guid ComponentGuid => new Guid("{cb8a2956-f62c-47d7-8fc2-046f58a54c18}");

    /// <summary>
    /// Largest tile side in pixels, used by the attributes as their maximum size.
    /// </summary>
    public int MaxBitmapSize => 256;

    public override void ClearData()
    {
      base.ClearData();
      // Rotation is read before Container is set to null, because that setter disposes the old
      // container.
      var container = Container as GH_RenderContentPreviewContainer;
      if (container is not null)
      {
        var appearance = container.Appearance;
        if (appearance is not null)
          Rotation = new(appearance.RotationX(), appearance.RotationY());
      }

      Container = null;
    }

    protected override void OnVolatileDataCollected()
    {
      // With no items the current container is left as it is.
      if (m_data.IsEmpty || m_data.DataCount == 0)
        return;

      try
      {
        GH_Colour ghColor = null;
        // Items from all branches are scanned in order, and the first item of a returning type
        // decides. Geometry sets the warning container but keeps scanning, so a later supported
        // item replaces it. Render content is checked before geometry.
        foreach (var item in m_data.Branches.SelectMany(l => l))
        {
          if (item is ModelRenderContent rc)
          {
            Container = new GH_RenderContentPreviewContainer(this, rc, Rotation);
            return;
          }
          if (item is IGH_GeometricGoo)
          {
            Container = new GH_NullPreviewContainer(this);
          }
          else if (item is ModelTextureSlot textureSlot)
          {
            Container = new GH_TextureSlotPreviewContainer(this, textureSlot);
            return;
          }
          else if (item is GH_Boolean boolean)
          {
            Container = new GH_BooleanPreviewContainer(this, boolean);
            return;
          }
          else if (item is GH_Number number)
          {
            Container = new GH_NumberPreviewContainer(this, number);
            return;
          }
          else if (GH_Convert.ToGHColour(item, GH_Conversion.Both, ref ghColor))
          {
            Container = new GH_ColorPreviewContainer(this, ghColor);
            return;
          }
        }
      }
      catch (Exception e)
      {
        // Any exception becomes an error message, and whatever container was set before it stays
        // in place.
        AddRuntimeMessage(GH_RuntimeMessageLevel.Error, $"Render content preview generated an error: {e.Message}");
      }
    }
  }
}
