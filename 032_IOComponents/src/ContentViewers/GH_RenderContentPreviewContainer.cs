/*
 * Previews a render material or render texture from the model as a rendered image. The constructor
 * converts the model content to a RenderContent and creates a PreviewAppearance, which starts with
 * the given rotation for materials. For materials, CreateImage starts a preview job tagged with a
 * signature; bitmaps that arrive through PreviewRendered replace the cached image only when their
 * signature matches the latest job. Enable and Disable attach and detach that handler. A
 * right-button drag over a material preview changes the appearance rotation and forces a
 * re-render.
 */
using System;
using System.Drawing;
using System.Windows.Forms;
using Grasshopper;
using Grasshopper.GUI;
using Grasshopper.GUI.Canvas;
using Grasshopper.Kernel;
using Grasshopper.Rhinoceros;
using Grasshopper.Rhinoceros.Render;
using Rhino;
using Rhino.Commands;
using Rhino.Geometry;
using Rhino.Render;
using static Rhino.Render.Utilities;

namespace IOComponents.ContentViewers
{
  public class GH_RenderContentPreviewContainer : GH_ImagePreviewContainer
  {
    private string _Message;

    /// <summary>
    /// These hold the drag state: m_mX and m_mY are the pointer position at mouse-down in the
    /// -1..+1 preview space, and m_aX and m_aY are the rotations at that moment.
    /// </summary>
    private bool m_interactive;
    private double m_mX;
    private double m_mY;
    private double m_aX;
    private double m_aY;

    private RenderContent m_render_content;
    private RenderContent RenderContent
    {
      get { return m_render_content; }
    }

    private PreviewJobSignature PreviewJobSignature { get; set; }

    internal PreviewAppearance PreviewAppearance { get; set; }

    /// <summary>
    /// Only material and texture content are converted; for any other content the render content
    /// and appearance stay null.
    /// </summary>
    public GH_RenderContentPreviewContainer(IGH_ActiveObject owner, ModelRenderContent content, Vector2d rotation) :
      base(owner)
    {
      switch (content)
      {
        case ModelRenderMaterial render_material:
          _Message = render_material.Path;
          m_render_content = render_material.ToRenderMaterial();
          PreviewAppearance = new PreviewAppearance(m_render_content.CppPointer);
          PreviewAppearance.SetRotationX(rotation.X);
          PreviewAppearance.SetRotationY(rotation.Y);
          break;

        case ModelRenderTexture render_texture:
          _Message = render_texture.Path;
          m_render_content = render_texture.ToRenderTexture(Instances.ActiveRhinoDoc);
          PreviewAppearance = new PreviewAppearance(m_render_content.CppPointer);
          break;
      }
    }

    public override SizeF LayoutSize(RectangleF box, Size minSize, Size maxSize)
    {
      float x = box.Width;
      float y = box.Height;
      // Starts as a square whose side is the longer box side clamped to the width limits, e.g. a
      // 300x200 box with width limits 50..250 gives 250x250.
      x = y = Math.Max(Math.Min(Math.Max(box.Width, box.Height), maxSize.Width), minSize.Width);

      if (RenderContent is RenderTexture texture)
      {
        Guid type = texture.TypeId;

        if (type == ContentUuids.HDRTextureType ||
            type == ContentUuids.BitmapTextureType ||
            type == ContentUuids.SimpleBitmapTextureType)
        {
          (int, int, int)? size = texture.PixelSize2;
          // Bitmap-like textures with a known pixel size keep their aspect ratio. A 1000x500
          // texture has ratio 2, so the 250 square becomes 250x125.
          if (size != null)
          {
            //calculate ratio between width and height
            float ratio = (float)size.Value.Item1 / (float)size.Value.Item2;
            //check whether the width is bigger than the height of the image size 
            if (size.Value.Item1 > size.Value.Item2)
            {
              // adapt the height to the calculated ratio
              y = x / ratio;
            }
            else
            {
              // adapt the width to the calculated ratio
              x = y * ratio;
            }
            //clamping checks to ensure the adapted size fits into boundaries.
            if (x < minSize.Width)
            {
              // Each clamp recomputes the other side from the ratio, so the aspect ratio is kept;
              // the later checks take precedence when the limits conflict.
              x = minSize.Width;
              y = x / ratio;
            }
            if (y < minSize.Height)
            {
              y = minSize.Height;
              x = y * ratio;
            }
            if (x > maxSize.Width)
            {
              x = maxSize.Width;
              y = x / ratio;
            }
            if (y > maxSize.Height)
            {
              y = maxSize.Height;
              x = y * ratio;
            }
          }
        }
      }
      return new SizeF(x, y);
    }

    public override void Dispose()
    {
      // The base disposes the cached image before the render objects it came from are released.
      base.Dispose();
      m_render_content?.Dispose();
      PreviewJobSignature?.Dispose();
      PreviewAppearance?.Dispose();
      m_render_content = null;
      PreviewJobSignature = null;
      PreviewAppearance = null;
    }

    public override string Message
    {
      get
      {
        return _Message;
      }
    }

    public override GH_ObjectResponse RespondToMouseDown(GH_Canvas sender, GH_CanvasMouseEvent e)
    {
      if ((RenderContent is RenderMaterial) && (e.Button == MouseButtons.Right))
      {
        Interval imgX = new Interval(-1, +1);
        Interval bndX = new Interval(Region.X, Region.X + Region.Width);
        Interval imgY = new Interval(-1, +1);
        Interval bndY = new Interval(Region.Y, Region.Y + Region.Height);

        // Maps the pointer from the region's span to -1..+1, e.g. the left edge gives -1 and the
        // centre gives 0.
        m_mX = imgX.ParameterAt(bndX.NormalizedParameterAt(e.CanvasX));
        m_mY = imgY.ParameterAt(bndY.NormalizedParameterAt(e.CanvasY));
        m_aX = PreviewAppearance.RotationX();
        m_aY = PreviewAppearance.RotationY();
        m_interactive = true;

        return GH_ObjectResponse.Capture;
      }
      else
      {
        return GH_ObjectResponse.Ignore;
      }
    }

    public override GH_ObjectResponse RespondToMouseMove(GH_Canvas sender, GH_CanvasMouseEvent e)
    {
      if ((RenderContent is RenderMaterial) && m_interactive && (e.Button == MouseButtons.Right))
      {
        Interval imgX = new Interval(-1, +1);
        Interval bndX = new Interval(Region.X, Region.X + Region.Width);
        Interval imgY = new Interval(-1, +1);
        Interval bndY = new Interval(Region.Y, Region.Y + Region.Height);

        // New rotation is the starting rotation plus the pointer's travel in preview space;
        // dragging from the left edge to the centre adds 1.
        PreviewAppearance.SetRotationX(m_aX - (m_mX - imgX.ParameterAt(bndX.NormalizedParameterAt(e.CanvasX))));
        PreviewAppearance.SetRotationY(m_aY - (m_mY - imgY.ParameterAt(bndY.NormalizedParameterAt(e.CanvasY))));

        // Dropping the cached image makes the next paint call CreateImage with the new rotation.
        Image = null;

        sender.Invalidate();

        return GH_ObjectResponse.Handled;
      }
      else
      {
        return GH_ObjectResponse.Ignore;
      }
    }

    public override GH_ObjectResponse RespondToMouseUp(GH_Canvas sender, GH_CanvasMouseEvent e)
    {
      if ((RenderContent is RenderMaterial) && m_interactive && (e.Button == MouseButtons.Right))
      {
        m_interactive = false;
        return GH_ObjectResponse.Release;
      }
      else
      {
        return GH_ObjectResponse.Ignore;
      }
    }

    public override void Enable()
    {
      base.Enable();
      // Removing before adding means repeated Enable calls leave a single subscription.
      RenderContent.PreviewRendered -= PreviewRendered;
      RenderContent.PreviewRendered += PreviewRendered;
    }

    public override void Disable()
    {
      RenderContent.PreviewRendered -= PreviewRendered;
      base.Disable();
    }


    private void PreviewRendered(object sender, PreviewRenderedEventArgs e)
    {
      var gh_job_signature = PreviewJobSignature;
      var jobs_send_signature = e.PreviewJobSignature;
      // The signature comparison drops bitmaps from stale or foreign jobs, e.g. a job from before
      // the last rotation or resize.
      if (gh_job_signature?.Compare(jobs_send_signature) == true)
      {
        Image = e.Bitmap;
        (Owner as ContentViewer).ExpireContentDisplay();
      }
    }

    /// <summary>
    /// Stores the result in Image itself as well as returning it; the base setter ignores the
    /// repeated assignment because it is the same reference.
    /// </summary>
    protected override Image CreateImage(Size size)
    {
      int x = size.Width;
      int y = size.Height;

      if (RenderContent is RenderTexture texture)
      {
        Bitmap bmp = new Bitmap(x, y);
        var flags = RenderTexture.TextureEvaluatorFlags.Normal;
        // If simulation fails, the bitmap is disposed and Image is left as it was.
        if (!texture.GenerateTextureSimulation(ref bmp, flags))
        {
          bmp.Dispose();
        }
        else
        {
          Image = bmp;
        }
      }
      else if (RenderContent is RenderMaterial material)
      {
        // A fresh signature for each request is what later lets PreviewRendered accept only this
        // job's bitmap.
        PreviewJobSignature = new PreviewJobSignature(x, y, material.RenderHash, Owner.InstanceGuid);
        var renderResult = PreviewRenderResult.Cancelled;
        Bitmap bitmap = RenderContent.GenerateRenderContentPreview(new LinearWorkflow(), material, x, y, true, PreviewJobSignature, PreviewAppearance, ref renderResult);
        if (renderResult == PreviewRenderResult.Success)
        {
          Image = bitmap;
        }
        else
        {
          // render preview did not succeed - falling back to quick render
          SceneServerData data = new SceneServerData(PreviewAppearance, SceneServerDataUsage.Synchronous);
          // The quick preview uses a synchronous scene server with the current rotation and scale,
          // so the fallback image matches the appearance the user has set.
          using (PreviewSceneServer scene_server = material.NewPreviewSceneServer(data))
          {
            if (scene_server is PreviewSceneServer server)
            {
              double rotationX = PreviewAppearance.RotationX();
              double rotationY = PreviewAppearance.RotationY();
              server.ApplyRotation(rotationX, rotationY, PreviewAppearance.RotationType());
              server.SetSceneScale(PreviewAppearance.Scale);
            }
            Result result = Result.Nothing;
            bitmap = RenderContent.GenerateQuickContentPreview(material, x, y, scene_server, true, 1, ref result);
            if (result == Result.Success)
              Image = bitmap;
          }
        }
      }

      return Image;
    }

    public override void SetupTooltip(PointF point, GH_TooltipDisplayEventArgs e)
    {
      // Only materials support interaction, so only they get the extra tooltip line.
      if (RenderContent is RenderMaterial)
      {
        e.Text += "\n\nHold Shift key to interact with this viewport";
      }
    }
  }
}
