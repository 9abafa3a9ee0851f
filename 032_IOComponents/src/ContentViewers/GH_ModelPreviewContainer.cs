/*
 * Shows a live, navigable Rhino view inside a canvas tile by keeping a ViewCaptureSettings whose
 * viewport holds the camera, and rasterising that viewport to a bitmap whenever an image is
 * requested. The constructor seeds the camera from the owner's stored ModelProjection or from a
 * default perspective, and takes the owner's display mode and grid flag. Mouse drags and context
 * menu choices change the capture viewport, then drop the cached image and expire the owner's
 * display so the canvas repaints. Detach writes the grid flag, the display mode and, for model
 * previews, the projection back to the owner, where the next container reads them.
 */
using Grasshopper;
using Grasshopper.Kernel;
using Grasshopper.GUI.Canvas;
using Grasshopper.GUI;
using Rhino;
using Rhino.Display;
using Rhino.DocObjects;
using Rhino.Geometry;
using System;
using System.Drawing;
using System.Linq;
using System.Windows.Forms;

namespace IOComponents.ContentViewers
{
  public class GH_ModelPreviewContainer : GH_ImagePreviewContainer
  {
    /// <summary>
    /// Holds the camera, display mode and capture options, and CaptureViewport reads its viewport
    /// back, so every camera change goes through here. It is set to null on disposal, which
    /// CreateImage, Message and Detach check for.
    /// </summary>
    ViewCaptureSettings CaptureSettings;

    /// <summary>
    /// When false, Detach leaves the owner's ModelProjection untouched, so camera changes made in
    /// this container are not saved.
    /// </summary>
    readonly bool Model;

    /// <summary>
    /// True from a mouse-down inside the tile until the next mouse-up; while it is set, mouse moves
    /// drive the camera instead of the base handling.
    /// </summary>
    bool MouseCaptured;

    public GH_ModelPreviewContainer(IGH_ActiveObject owner, bool model = true) : base(owner)
    {
      CaptureSettings = new ViewCaptureSettings();
      Model = model;

      // The temporary viewport only configures the capture settings and is disposed when this
      // block ends.
      using (var vp = new RhinoViewport())
      {
        var projection = (owner as ContentViewer).ModelProjection;
        
        // A stored projection restores the camera as the previous container left it.
        if (projection != null)
        {
          vp.SetViewProjection(projection, false);
          vp.Name = "Model";
        }
        else
        {
          vp.SetProjection(DefinedViewportProjection.Perspective, "Model", false);

          // With no model-space objects, or no active document, there is nothing for zoom extents
          // to fit, so the view frames the construction grid instead. Example: spacing 1 and 70
          // grid lines give span 70/√2 ≈ 49.5, a flat square from -49.5 to 49.5 on the plane.
          if ((RhinoDoc.ActiveDoc?.Objects.ObjectCount(new ObjectEnumeratorSettings() { SpaceFilter = ActiveSpace.ModelSpace }) ?? 0) == 0)
          {
            var plane = vp.GetConstructionPlane();
            var span = plane.GridSpacing * plane.GridLineCount / Math.Sqrt(2.0);
            var box = new Box(plane.Plane, new Interval(-span, span), new Interval(-span, span), new Interval(0.0, 0.0));
            vp.ZoomBoundingBox(box.BoundingBox);
          }
          else
            vp.ZoomExtents();
        }

        // A display mode with a realtime display id is swapped for Rendered, and an id that
        // resolves to no mode falls back to Shaded; the menu leaves out the same realtime modes.
        var mode = DisplayModeDescription.GetDisplayMode(Owner.DisplayModeId);
        if (mode != null && mode.DisplayAttributes.RealtimeDisplayId != Guid.Empty)
          mode = DisplayModeDescription.GetDisplayMode(DisplayModeDescription.RenderedId);

        vp.DisplayMode = mode ?? DisplayModeDescription.GetDisplayMode(DisplayModeDescription.ShadedId);

        // Grid and axes share one flag here, in the menu toggle and in Detach.
        vp.ConstructionGridVisible = Owner.DrawGrid;
        vp.ConstructionAxesVisible = Owner.DrawGrid;

        CaptureSettings.SetViewport(vp);
        // Raster capture at 96 dpi; CreateImage sets the pixel layout and the grid and axis flags
        // on each call.
        CaptureSettings.Resolution = 96.0;
        CaptureSettings.RasterMode = true;
        CaptureSettings.DrawAxis = false;

        CaptureSettings.DrawMargins = true;
        CaptureSettings.DrawClippingPlanes = true;

        CaptureSettings.DrawBackground = true;

        CaptureSettings.ApplyDisplayModeThicknessScales = true;
      }
    }

    public override void Dispose()
    {
      // The using block keeps the original instance, so the field is nulled first and the settings
      // are still disposed when the block ends; later calls then see a null CaptureViewport.
      using (CaptureSettings)
        CaptureSettings = null;

      base.Dispose();
    }

    public override void Attach(GH_Canvas canvas)
    {
      base.Attach(canvas);

      CreateControl(canvas);
    }
    public override void Detach()
    {
      // Copies the user's grid, display mode and, for model previews, camera choices onto the
      // owner, where the constructor reads them when a new container is made.
      var viewport = CaptureViewport;
      if (viewport != null)
      {
        Owner.DrawGrid = viewport.ConstructionGridVisible;
        Owner.DisplayModeId = viewport.DisplayMode.Id;

        if (Model)
          Owner.ModelProjection = new ViewportInfo(viewport);
      }

      DestroyControl();

      base.Detach();
    }

    public override void OnSelected(bool selected)
    {
      // Selecting the tile moves its owner to the front of the document's object order.
      if (selected)
        Owner.OnPingDocument()?.ArrangeObject(Owner, GH_Arrange.MoveToFront);

      base.OnSelected(selected);
    }

    public override string Message
    {
      // Shows the viewport name: "Model" at first, then the projection name chosen through Set
      // View.
      get { return CaptureViewport?.Name ?? string.Empty; }
    }

    public RhinoViewport Viewport
    {
      get { return IsControlVisible() ? ControlViewport : CaptureViewport; }
    }

    ContentViewer Owner
    {
      get { return base.Owner as ContentViewer; }
    }

    RhinoViewport CaptureViewport
    {
      // Null once the container is disposed.
      get { return CaptureSettings?.GetViewport(); }
    }

    public override void Invalidate()
    {
      InvalidateControl();

      base.Invalidate();
    }

    public override bool Render(Graphics graphics, RectangleF region, int alpha)
    {
      var rect = GH_Convert.ToRectangle(region);
      // The screen port is kept at the tile's pixel size with its origin at the tile's corner, so
      // tile-relative mouse points map onto this viewport.
      CaptureViewport?.SetScreenPort(0, rect.Width, rect.Height, 0);

      if (ControlViewport != null)
      {
        if (GH_Canvas.ZoomFadeLow == byte.MaxValue)
          ShowControl();
        else
          HideControl();

        if (IsControlVisible() || GH_Canvas.ZoomFadeLow < byte.MaxValue)
          return true;
      }

      return base.Render(graphics, region, alpha);
    }

    /// <summary>
    /// Returns null once the settings are disposed. The grid and axis flags are copied from the
    /// viewport on every capture, so menu toggles show up in the next image.
    /// </summary>
    protected override Image CreateImage(Size size)
    {
      if (CaptureViewport == null)
        return null;

      CaptureSettings.DrawGrid = CaptureViewport.ConstructionGridVisible;
      CaptureSettings.DrawAxis = CaptureViewport.ConstructionAxesVisible;

      // The layout fills the whole requested size, so the bitmap matches the tile dimensions
      // passed in.
      CaptureSettings.SetLayout(size, new Rectangle(0, 0, size.Width, size.Height));
      return ViewCapture.CaptureToBitmap(CaptureSettings);
    }

    /// <summary>
    /// Last pointer position in tile-relative pixels, the same space as the screen port set in
    /// Render; each move hands this point and the new one to the viewport's mouse navigation.
    /// </summary>
    System.Drawing.Point PreviousMouseLocation
    { get; set; }
    public override GH_ObjectResponse RespondToMouseDown(GH_Canvas sender, GH_CanvasMouseEvent e)
    {
      // Presses outside the tile go to the base class. Inside, the canvas point is shifted by the
      // tile's corner, e.g. canvas (250, 140) with Region at (200, 100) becomes (50, 40).
      if (Region.Contains(e.CanvasLocation))
      {
        var location = e.CanvasLocation;
        location.X -= Region.X;
        location.Y -= Region.Y;

        PreviousMouseLocation = GH_Convert.ToPoint(location);

        // Capture keeps the following moves and the release routed to this object even when the
        // pointer leaves the tile.
        MouseCaptured = true;
        return GH_ObjectResponse.Capture;
      }

      return base.RespondToMouseDown(sender, e);
    }

    public override GH_ObjectResponse RespondToMouseUp(GH_Canvas sender, GH_CanvasMouseEvent e)
    {
      if (MouseCaptured)
      {
        MouseCaptured = false;
        return GH_ObjectResponse.Release;
      }

      return base.RespondToMouseUp(sender, e);
    }

    public override GH_ObjectResponse RespondToMouseMove(GH_Canvas sender, GH_CanvasMouseEvent e)
    {
      if (MouseCaptured)
      {
        var location = e.CanvasLocation;
        location.X -= Region.X;
        location.Y -= Region.Y;

        var mouseLocation = GH_Convert.ToPoint(location);

        // Identical points give no navigation, so they are consumed without doing any work.
        if (PreviousMouseLocation == mouseLocation)
          return GH_ObjectResponse.Handled;

        var changed = false;

        // A previous point of (0, 0) counts as empty and skips navigation for this step, though
        // the new point is still recorded below.
        if (!PreviousMouseLocation.IsEmpty && CaptureViewport != null)
        {
          // A right drag orbits around the target and Ctrl+right drag changes the lens length; a
          // left drag pans and Ctrl+left drag dolly zooms. Other buttons only update the stored
          // point.
          if (e.Button == MouseButtons.Right)
          {
            if (Control.ModifierKeys.HasFlag(Keys.Control))
              CaptureViewport.MouseAdjustLensLength(PreviousMouseLocation, mouseLocation);
            else
              CaptureViewport.MouseRotateAroundTarget(PreviousMouseLocation, mouseLocation);

            changed = true;
          }

          if (e.Button == MouseButtons.Left)
          {
            if (Control.ModifierKeys.HasFlag(Keys.Control))
              CaptureViewport.MouseDollyZoom(PreviousMouseLocation, mouseLocation);
            else
              CaptureViewport.MouseLateralDolly(PreviousMouseLocation, mouseLocation);

            changed = true;
          }
        }

        // Updated on every move, so each step applies only the delta since the previous one.
        PreviousMouseLocation = mouseLocation;

        // Only camera changes drop the cached image and expire the owner's display, which triggers
        // a redraw with a fresh capture.
        if (changed)
        {
          base.Invalidate();
          Owner.OnDisplayExpired(false);
        }

        return GH_ObjectResponse.Handled;
      }

      return base.RespondToMouseMove(sender, e);
    }

    public override GH_ObjectResponse RespondToMouseDoubleClick(GH_Canvas sender, GH_CanvasMouseEvent e)
    {
      if (Region.Contains(e.CanvasLocation))
      {
        // A double-click inside the tile zooms the capture camera to the document's extents.
        CaptureViewport.ZoomExtents();

        base.Invalidate();
        Owner.OnDisplayExpired(false);

        return GH_ObjectResponse.Handled;
      }

      return base.RespondToMouseDoubleClick(sender, e);
    }

    #region ViewportControl

    RhinoViewport ControlViewport
    { get { return null; } }
    internal void CreateControl(GH_Canvas canvas)
    {

    }
    internal void DestroyControl()
    {

    }

    public void ShowControl()
    {

    }
    public void HideControl()
    {

    }

    public void UpdateControl(GH_Canvas canvas)
    {

    }

    public void InvalidateControl()
    {

    }
    public bool IsControlVisible()
    {
      return false;
    }
    #endregion

    /// <summary>
    /// Items are added only while a capture viewport exists; each handler changes it through the
    /// Set methods below.
    /// </summary>
    public override void AppendMenuItems(ToolStripDropDown menu)
    {
      var viewport = CaptureViewport;
      if (viewport != null)
      {
        GH_DocumentObject.Menu_AppendSeparator(menu);

        var view = GH_DocumentObject.Menu_AppendItem(menu, "Set View");
        var perspectives = new[]
        {
          DefinedViewportProjection.Top,
          DefinedViewportProjection.Bottom,
          DefinedViewportProjection.Left,
          DefinedViewportProjection.Right,
          DefinedViewportProjection.Front,
          DefinedViewportProjection.Back,
          DefinedViewportProjection.Perspective
        };
        // foreach gives each lambda its own loop variable, so every item sets its own projection.
        foreach (var perspective in perspectives)
          GH_DocumentObject.Menu_AppendItem(view.DropDown, perspective.ToString(), (s, e) => SetView(perspective));

        GH_DocumentObject.Menu_AppendSeparator(view.DropDown);

        var iso = GH_DocumentObject.Menu_AppendItem(view.DropDown, "Isometric");
        var isometrics = new[]
        {
          new { Name = "NE", Projection = IsometricCamera.NESW },
          new { Name = "NW", Projection = IsometricCamera.NWSE },
          new { Name = "SE", Projection = IsometricCamera.SENW },
          new { Name = "SW", Projection = IsometricCamera.SWNE }
        };
        foreach (var isometric in isometrics)
          GH_DocumentObject.Menu_AppendItem(iso.DropDown, isometric.Name, (s, e) => SetView(isometric.Projection));

        var dm = GH_DocumentObject.Menu_AppendItem(menu, "Display Mode");
        // Lists only modes marked for menus and without a realtime display id, the same filter the
        // constructor applies; the current mode gets a check mark.
        foreach (var mode in DisplayModeDescription.GetDisplayModes().Where(x => x.InMenu))
        {
          if (mode.DisplayAttributes.RealtimeDisplayId != Guid.Empty)
            continue;

          GH_DocumentObject.Menu_AppendItem(dm.DropDown,
            mode.LocalName, (s, e) => SetDisplayMode(mode), true, viewport.DisplayMode.Id == mode.Id);
        }

        // The handler reads the grid state at click time and flips grid and axes together.
        GH_DocumentObject.Menu_AppendItem(menu,
          "Grid", (s, e) => SetConstructionGridVisible(!viewport.ConstructionGridVisible), true, viewport.ConstructionGridVisible);

        GH_DocumentObject.Menu_AppendSeparator(menu);
      }
    }

    /// <summary>
    /// Sets the camera to a standard view, zooms to extents and names the viewport after the
    /// projection, which Message then shows, e.g. "Top".
    /// </summary>
    private void SetView(DefinedViewportProjection projection)
    {
      var viewport = ControlViewport;
      if (viewport != null)
      {
        viewport.SetProjection(projection, projection.ToString(), true);
        viewport.ZoomExtents();

        InvalidateControl();
      }

      viewport = CaptureViewport;
      if (viewport != null)
      {
        viewport.SetProjection(projection, projection.ToString(), true);
        viewport.ZoomExtents();

        base.Invalidate();
        Owner.OnDisplayExpired(false);
      }
    }
    /// <summary>
    /// Same as the overload above but for isometric cameras; the viewport is named "Isometric"
    /// whichever corner is chosen.
    /// </summary>
    private void SetView(IsometricCamera projection)
    {
      var viewport = ControlViewport;
      if (viewport != null)
      {
        viewport.SetProjection(projection, "Isometric", true);
        viewport.ZoomExtents();

        InvalidateControl();
      }

      viewport = CaptureViewport;
      if (viewport != null)
      {
        viewport.SetProjection(projection, "Isometric", true);
        viewport.ZoomExtents();

        base.Invalidate();
        Owner.OnDisplayExpired(false);
      }
    }

    /// <summary>
    /// Applies the chosen mode and repaints; Detach later stores its id on the owner.
    /// </summary>
    void SetDisplayMode(DisplayModeDescription mode)
    {
      var viewport = ControlViewport;
      if (viewport != null)
      {
        viewport.DisplayMode = mode;
        InvalidateControl();
      }

      viewport = CaptureViewport;
      if (viewport != null)
      {
        viewport.DisplayMode = mode;

        base.Invalidate();
        Owner.OnDisplayExpired(false);
      }
    }
    /// <summary>
    /// Grid and axes are switched together, and CreateImage copies both onto the capture settings.
    /// </summary>
    void SetConstructionGridVisible(bool visible)
    {
      var viewport = ControlViewport;
      if (viewport != null)
      {
        viewport.ConstructionGridVisible = visible;
        viewport.ConstructionAxesVisible = visible;
        InvalidateControl();
      }

      viewport = CaptureViewport;
      if (viewport != null)
      {
        viewport.ConstructionGridVisible = visible;
        viewport.ConstructionAxesVisible = visible;

        base.Invalidate();
        Owner.OnDisplayExpired(false);
      }
    }
  }
}
