/*
 * Shows a preview of the first non-null item that reaches a canvas parameter. It picks a preview
 * container from the item's type or, for geometry, fits the camera of a viewport that the
 * attributes own. OnVolatileDataCollected chooses the preview, the Container property swaps
 * containers, and ClearData resets between solutions, saving the render rotation and restoring the
 * camera. ModelProjection holds the camera as it was before any fit, so each fit starts from it
 * and the view can be put back. Enabling and disabling follow lock state and document events, and
 * they also add or remove the handler for viewport changes on the active canvas.
 */
using Grasshopper;
using Grasshopper.GUI;
using Grasshopper.GUI.Canvas;
using Grasshopper.Kernel;
using Grasshopper.Kernel.Data;
using Grasshopper.Kernel.Expressions;
using Grasshopper.Kernel.Special;
using Grasshopper.Kernel.Types;
using Grasshopper.Rhinoceros.Annotations;
using Grasshopper.Rhinoceros.Display;
using Grasshopper.Rhinoceros.Drafting;
using Grasshopper.Rhinoceros.Model;
using Grasshopper.Rhinoceros.Render;
using Rhino;
using Rhino.Display;
using Rhino.DocObjects;
using Rhino.Geometry;
using System;
using System.Drawing;
using System.IO;
using System.Windows.Forms;

namespace IOComponents.ContentViewers
{
  public class Param_ContentViewer : GH_Param<IGH_Goo>
  {
    public override Guid ComponentGuid => new Guid("{cb8a2956-f62c-47d7-8fc2-046f58a54c18}");
    protected override Bitmap Icon => Properties.Resources.ContentViewer_24x24;
    public override GH_Exposure Exposure => GH_Exposure.primary;

    /// <summary>
    /// Camera captured from the viewport before the first fit; fits work on a copy of it, and
    /// ClearData or removal disposes it and sets it to null.
    /// </summary>
    internal ViewportInfo ModelProjection;
    /// <summary>
    /// Settings kept while no viewport exists; DisableContainer copies the grid and display mode
    /// back from the viewport before destroying it, and the menu items change them.
    /// </summary>
    internal bool DrawGrid;
    /// <summary>
    /// Render preview rotation, refreshed from the render content preview in ClearData so the next
    /// such preview is built with the same angles.
    /// </summary>
    internal Vector2d Rotation = new Vector2d(0.5, 0.5);
    internal Guid DisplayModeId = DisplayModeDescription.ShadedId;

    public Param_ContentViewer() : base(new GH_InstanceDescription("Content Viewer", "Viewer", "A graphical viewer for content.", "Params", "Util"))
    {
      // Optional, so an unconnected viewer does not raise a missing-input warning.
      Optional = true;
      // Placeholder container that lives as long as the parameter; the Container setter never
      // disposes it.
      NullContainer = new GH_NullPreviewContainer(this);
    }

    protected override IGH_Goo InstantiateT() => null;
    public override void CreateAttributes()
    {
      m_attributes = new ContentViewerAttributes(this);
    }
    private ContentViewerAttributes Attributes => m_attributes as ContentViewerAttributes;

    public int MaxBitmapSize => 256;

    public override bool Locked
    {
      get => base.Locked;
      set
      {
        // Returning on an unchanged value keeps the viewport handler from being added twice.
        if (base.Locked == value) return;

        base.Locked = value;
        // No document is passed when unlocking, so the preview reattaches to whichever canvas is
        // active.
        if (value)
          DisableContainer();
        else EnableContainer();
      }
    }
    public override void AddedToDocument(GH_Document document)
    {
      base.AddedToDocument(document);
      EnableContainer(document);
    }

    public override void RemovedFromDocument(GH_Document document)
    {
      // Disabling comes first, while the attributes and viewport still exist, because
      // DisableContainer reads the viewport to save its settings.
      DisableContainer();

      base.RemovedFromDocument(document);

      (m_attributes as IDisposable).Dispose();
      ModelProjection?.Dispose();
      ModelProjection = null;
    }
    public override void MovedBetweenDocuments(GH_Document oldDocument, GH_Document newDocument)
    {
      // Detach from the old canvas before the base move, then attach only if the active canvas now
      // shows the new document.
      DisableContainer();

      base.MovedBetweenDocuments(oldDocument, newDocument);
      EnableContainer(newDocument);
    }
    public override void DocumentContextChanged(GH_Document document, GH_DocumentContext context)
    {
      switch (context)
      {
        // On close, unload or lock, the container is disabled before the attributes are told; on
        // open, load or unlock, the attributes are updated first and the container is enabled
        // afterwards.
        case GH_DocumentContext.Close:
        case GH_DocumentContext.Unloaded:
        case GH_DocumentContext.Lock:
          DisableContainer();
          Attributes.DocumentContextChanged(document, context);

          break;

        case GH_DocumentContext.Open:
        case GH_DocumentContext.Loaded:
        case GH_DocumentContext.Unlock:
          Attributes.DocumentContextChanged(document, context);
          EnableContainer(document);

          break;
      }
    }
    /// <summary>
    /// Passes the canvas that changed to the attributes so the embedded viewport can be updated.
    /// </summary>
    private void ActiveCanvas_ViewportChanged(object sender, GH_CanvasViewportChangedEventArgs e) => Attributes.UpdateViewport(sender as GH_Canvas);

    internal GH_PreviewContainer Container
    {
      get => m_container;
      set
      {
        // Assigning the current container again does nothing, so it is not disabled and
        // re-enabled.
        if (value == m_container) return;

        m_container?.Disable();

        // NullContainer is reused across solutions, so only other outgoing containers are
        // disposed.
        if (m_container != NullContainer) m_container?.Dispose();
        m_container = value;

        m_container?.Enable();

        Attributes.PerformLayout();
      }
    }

    private readonly GH_PreviewContainer NullContainer;
    private GH_PreviewContainer m_container;

    protected void EnableContainer(GH_Document document = null)
    {
      // A locked viewer never enables its preview.
      if (Locked) return;

      var canvas = Instances.ActiveCanvas;

      if (canvas == null) return;
      // When a document is given, nothing happens unless the active canvas shows that document.
      if ((document != null) && (canvas.Document != document)) return;

      Container?.Enable();
      // DisableContainer removes this handler again; a new delegate over the same method and
      // target compares equal, so the removal matches.
      canvas.ViewportChanged += new GH_Canvas.ViewportChangedEventHandler(ActiveCanvas_ViewportChanged);
    }
    protected void DisableContainer()
    {
      var canvas = Instances.ActiveCanvas;
      if (canvas != null) canvas.ViewportChanged -= new GH_Canvas.ViewportChangedEventHandler(ActiveCanvas_ViewportChanged);

      Container?.Disable();

      // The grid, display mode and camera are saved before the viewport is destroyed so a later
      // viewport can be set up with them; a camera saved earlier is kept.
      if (Attributes.Viewport is RhinoViewport viewport)
      {
        DrawGrid = viewport.ConstructionGridVisible;
        DisplayModeId = viewport.DisplayMode.Id;

        if (ModelProjection == null) ModelProjection = new ViewportInfo(viewport);
        Attributes.DestroyViewport();
      }
    }

    public override void ClearData()
    {
      base.ClearData();
      Attributes.Message = null;

      // Keep the rotation the render preview currently has before the container is dropped below.
      if (Container is GH_RenderContentPreviewContainer container)
      {
        var appearence = container.PreviewAppearance;
        if (appearence != null)
          Rotation = new Vector2d(appearence.RotationX(), appearence.RotationY());
      }

      if (Attributes.Viewport is RhinoViewport viewport)
      {
        // With no wires left the viewport goes back to the saved camera; with sources, the next
        // collection captures the current camera as the new base.
        if (ModelProjection != null)
        {
          if (SourceCount == 0)
            viewport.SetViewProjection(ModelProjection, false);

          ModelProjection.Dispose();
          ModelProjection = null;

          Attributes.InvalidateViewport();
        }
      }

      // Each solution starts with no container, and OnVolatileDataCollected picks a new one.
      Container = null;
    }

    protected override void OnVolatileDataCollected()
    {
      // Without wires the viewer keeps what ClearData left, which is no container.
      if (SourceCount == 0) return;

      try
      {
        // NullContainer stands in until a matching item is found; if every item is null it stays,
        // and the finally block destroys the viewport.
        Container = NullContainer;

        // Only the first non-null item is shown, because every path below either returns or
        // converts the item and falls through to the type tests.
        foreach (var branch in m_data.Branches)
        {
          for (var i = 0; i < branch.Count; i++)
          {
            var goo = branch[i];
            if (goo == null) continue;

            // Strings are tried in turn as an expression, a colour, an existing fully qualified
            // file path and finally plain text; the first two replace goo and fall through to the
            // type tests.
            if (goo is GH_String str)
            {
              GH_Colour col = null;
              var expression = GH_Convert.ParseExpression(str.Value, false);
              if (expression != null && expression.Type != GH_VariantType.@null)
                goo = expression.ToGoo();
              else if (GH_Convert.ToGHColour_Secondary(str, ref col) && col.Value.IsNamedColor == col.Value.IsKnownColor)
                goo = col;
              else if (Grasshopper.Kernel.GH_FilePathUtils.IsFullyQualifiedPath(str.Value) && File.Exists(str.Value))
              {
                Container = new GH_FilePreviewContainer(this, new FileInfo(str.Value));
                return;
              }
              else
              {
                Container = new GH_TextPreviewContainer(this, str.Value);
                return;
              }
            }

            if (goo is GH_Boolean boolean)
            {
              Container = new GH_BooleanPreviewContainer(this, boolean.Value);
              return;
            }

            if (goo is GH_Integer integer)
            {
              Container = new GH_NumberPreviewContainer(this, integer.Value);
              return;
            }
            if (goo is GH_Number number)
            {
              Container = new GH_NumberPreviewContainer(this, number.Value);
              return;
            }

            if (goo is GH_Interval interval)
            {
              Container = new GH_Interval1DPreviewContainer(this, interval.Value);
              return;
            }
            if (goo is GH_Interval2D interval2D)
            {
              Container = new GH_Interval2DPreviewContainer(this, interval2D.Value);
              return;
            }

            if (goo is GH_Point point)
            {
              Container = new GH_PointPreviewContainer(this, point.Value);
              return;
            }

            if (goo is GH_Vector vector)
            {
              Container = new GH_VectorPreviewContainer(this, vector.Value);
              return;
            }

            if (goo is GH_Colour colour)
            {
              Container = new GH_ColorPreviewContainer(this, colour);
              return;
            }

            if (goo is ModelRenderContent content)
            {
              Container = new GH_RenderContentPreviewContainer(this, content, Rotation);
              return;
            }

            if (goo is ModelTextureSlot slot)
            {
              Container = (new GH_TextureSlotPreviewContainer(this, slot));
              return;
            }

            if (goo is ModelLayer layer)
            {
              Container = new GH_LayerPreviewContainer(this, layer);
              return;
            }

            if (goo is ModelLinetype linetype)
            {
              Container = new GH_LinetypePreviewContainer(this, linetype);
              return;
            }

            if (goo is ModelHatchPattern pattern)
            {
              Container = new GH_HatchPatternPreviewContainer(this, pattern);
              return;
            }

            if (goo is ModelAnnotationStyle style)
            {
              Container = new GH_AnnotationStylePreviewContainer(this, style);
              return;
            }

            if (goo is ModelView view)
            {
              Container = new GH_ModelViewPreviewContainer(this, view);
              return;
            }

            if (goo is ModelViewport modelViewport)
            {
              Container = new GH_ViewportPreviewContainer(this, modelViewport);
              return;
            }

            // Model objects are previewed through their geometry.
            if (goo is ModelObject target)
              goo = target.Geometry;

            // Geometry is drawn in the attributes' viewport instead of a container when a viewport
            // exists, and Container is set to null so the finally block keeps that viewport.
            if (goo is IGH_GeometricGoo geom)
            {
              Attributes.Message = geom.TypeName;

              if (Attributes.Viewport is RhinoViewport viewport)
              {
                if (ModelProjection == null) ModelProjection = new ViewportInfo(viewport);

                // A copy is used so ModelProjection stays unchanged as the base for later fits.
                using (var projection = new ViewportInfo(ModelProjection))
                {
                  // The box is measured in camera coordinates so DollyExtents can fit it to the
                  // view, then mapped back to world coordinates so its centre can become the
                  // camera target.
                  var wp = projection.GetXform(CoordinateSystem.World, CoordinateSystem.Camera);
                  var ws = projection.GetXform(CoordinateSystem.Camera, CoordinateSystem.World);

                  var bb = geom.GetBoundingBox(wp);
                  projection.DollyExtents(bb, 1.1);
                  viewport.SetViewProjection(projection, false);

                  bb.Transform(ws);
                  viewport.SetCameraTarget(bb.Center, false);

                  Attributes.InvalidateViewport();
                  Container = null;
                }
              }

              return;
            }

            Container = new GH_DefaultPreviewContainer(this, goo);
            return;
          }
        }
      }
      catch (Exception ex)
      {
        // Errors become a runtime message, and the finally block still runs.
        AddRuntimeMessage(GH_RuntimeMessageLevel.Error, ex.Message);
      }
      finally
      {
        // A container and the viewport are never kept together: any non-null container,
        // NullContainer included, causes the viewport to be destroyed.
        if (Container != null)
          Attributes.DestroyViewport();
      }
    }

    public override void AppendAdditionalMenuItems(ToolStripDropDown menu)
    {
      Menu_AppendWireDisplay(menu);
      Menu_AppendDisconnectWires(menu);

      // Display mode and grid options appear only for model view previews; realtime display modes
      // are left out, and the items are disabled while locked.
      if (Container is GH_ModelViewPreviewContainer)
      {
        Menu_AppendSeparator(menu);
        var container = Menu_AppendItem(menu, "Display Mode");
        foreach (var mode in DisplayModeDescription.GetDisplayModes())
        {
          if (mode.DisplayAttributes.RealtimeDisplayId != Guid.Empty) continue;

          Menu_AppendItem(container.DropDown, mode.LocalName, (s, e) => SetDisplayMode(mode), enabled: !Locked, @checked: DisplayModeId == mode.Id);
        }

        Menu_AppendItem(menu, "Grid", (s, e) => SetConstructionGridVisible(!DrawGrid), enabled: !Locked, @checked: DrawGrid);
        Menu_AppendSeparator(menu);
      }
    }

    private void SetDisplayMode(DisplayModeDescription mode)
    {
      if (mode.Id == DisplayModeId) return;
      DisplayModeId = mode.Id;

      // The new mode is stored even when no viewport exists, in which case OnDisplayExpired
      // redraws; otherwise the live viewport is changed and redrawn.
      if (Attributes.Viewport == null)
        OnDisplayExpired(false);
      else
      {
        Attributes.Viewport.DisplayMode = mode;
        Attributes.InvalidateViewport();
      }
    }

    private void SetConstructionGridVisible(bool visible)
    {
      if (visible == DrawGrid) return;

      DrawGrid = visible;

      if (Attributes.Viewport == null)
        OnDisplayExpired(false);
      else
      {
        // Grid and axes are switched together from the one flag.
        Attributes.Viewport.ConstructionGridVisible = visible;
        Attributes.Viewport.ConstructionAxesVisible = visible;

        Attributes.InvalidateViewport();
      }
    }
  }
}
