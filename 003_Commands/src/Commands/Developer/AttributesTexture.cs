/*
 * Registers a hidden render texture that samples an in-memory Bitmap through MemoryBitmapEvaluator
 * and is flagged as linear, HDR-capable and a normal map. The constructor fixes WCS box
 * projection, unit repeat and zero rotation. BitmapTexture must be set before evaluation, because
 * CreateEvaluator yields null without it.
 */
using System;
using System.Drawing;
using System.Runtime.InteropServices;
using Rhino.Commands;
using Rhino.DocObjects;
using Rhino.Geometry;
using Rhino.Render;

namespace Commands.Commands.Developer
{
  [Guid("c5e53da4-8842-4f3c-b33d-6986ad16aab0")]
  [CustomRenderContent("", false, "General", false, false, false,
    Category = "image-based",
    IsElevated = false,
    IsBuiltIn = true, 
    ImageBased = true, 
    IsPrivate = true, 
    IsLinear = true,
    IsHdrCapable = true,
    IsNormalMap = true
    )] // Will be invisible in the normal user interface.
  public class AttributesTexture : RenderTexture
  {
    public Bitmap BitmapTexture { get; set; }

    public AttributesTexture()
    {
      ModifyRenderContentStyles(RenderContentStyles.LocalMapping, RenderContentStyles.StandardPageFlowTexture);

      SetProjectionMode(TextureProjectionMode.WcsBox, ChangeContexts.Program);
      SetRepeat(new Vector3d(1, 1, 1), ChangeContexts.Program);
      SetRotation(new Vector3d(0, 0, 0), ChangeContexts.Program);
    }

    public override TextureEvaluator CreateEvaluator(TextureEvaluatorFlags evaluatorFlags)
    {
      var bitmap = BitmapTexture;

      // Without a bitmap no evaluator is made, and the caller gets null instead of something to
      // sample.
      if (bitmap == null)
        return null;

      return new MemoryBitmapEvaluator(evaluatorFlags)
      {
        BitmapTexture = bitmap
      };
    }

    /// <summary>
    /// Reports the bitmap's width and height with depth 0, e.g. (10, 10, 0) for a 10 by 10 image,
    /// or null when no bitmap is set.
    /// </summary>
    public override (int width, int height, int depth)? PixelSize2 => BitmapTexture is Bitmap bitmap ? ((int, int, int)?)(bitmap.Width, bitmap.Height, 0) : null;

    public override string TypeName => Rhino.UI.Localization.LocalizeString("Attributes Tester texture", 1878);

    public override string TypeDescription => Rhino.UI.Localization.LocalizeString("Quick texture for debugging access to IsNormal, IsLinear and IsHdrCapable", 1890);
  }
}
