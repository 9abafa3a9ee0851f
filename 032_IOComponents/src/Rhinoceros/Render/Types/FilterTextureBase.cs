/*
 * Serves as the base for render textures that wrap a child "base-texture" and change its colours.
 * The constructor sets the styles, a WCS box projection, unit repeat and zero rotation without
 * raising change events. Pixel size and render hash come from the base texture. Subclasses supply
 * a TextureFilterEvaluator that forwards lookups to the base texture's own evaluator.
 */
using System;
using System.Linq;
using Rhino.Display;
using Rhino.Geometry;
using Rhino.Render;

namespace IOComponents.Rhinoceros.Render.Types
{
    public abstract class FilterTextureBase : RenderTexture
    {
        protected FilterTextureBase()
        {
            ModifyRenderContentStyles(RenderContentStyles.LocalTextureMapping, RenderContentStyles.TextureSummary | RenderContentStyles.GraphDisplay | RenderContentStyles.DynamicFields);
            // ChangeContexts.Ignore keeps this default setup from raising change notifications
            // during construction.
            SetProjectionMode(TextureProjectionMode.WcsBox, RenderContent.ChangeContexts.Ignore);
            SetRepeat(new Vector3d(1, 1, 1), RenderContent.ChangeContexts.Ignore);
            SetRotation(new Vector3d(0, 0, 0), RenderContent.ChangeContexts.Ignore);
        }

        protected FilterTextureBase(RenderTexture texture) : this()
        {
            BaseTexture = texture;
        }

        /// <summary>
        /// Stored as the child named "base-texture", so it lives in the content hierarchy and is
        /// read from there each time.
        /// </summary>
        protected RenderTexture? BaseTexture
        {
            get => FindChild("base-texture") as RenderTexture;
            set => SetChild(value!,  "base-texture");
        }

        public override (int width, int height, int depth)? PixelSize2 => BaseTexture?.PixelSize2;

        protected override uint CalculateRenderHash2(CrcRenderHashFlags flags, string[] excludeParameterNames)
        {
            // The hash of the base texture is XORed with the hash of this type's id, so the
            // filtered result hashes differently from the base alone; without a base texture the
            // hash is 0.
            if (BaseTexture is { } baseTexture)
                return baseTexture.RenderHashExclude(flags, String.Join(";", excludeParameterNames)) ^ (uint)(TypeId.GetHashCode());
            return 0;
        }

        public override TextureEvaluator CreateEvaluator(TextureEvaluatorFlags evaluatorFlags)
        {
            // Used when a subclass has no base texture: every lookup returns Color4f.Empty.
            return new NullTextureEvaluator();
        }

        class NullTextureEvaluator : TextureEvaluator
        {
            public NullTextureEvaluator() : base(TextureEvaluatorFlags.Normal)
            {
            }

            public override Color4f GetColor(Point3d uvw, Vector3d duvwdx, Vector3d duvwdy)
            {
                return Color4f.Empty;
            }
        }

        protected class TextureFilterEvaluator : TextureEvaluator
        { 
            protected readonly RenderTexture Texture;
            protected TextureEvaluator? TextureEvaluator;

            protected TextureFilterEvaluator(TextureEvaluatorFlags evaluatorFlags, RenderTexture texture) : base(evaluatorFlags)
            {
                Texture = texture;
                // The base texture's evaluator is created once here and released in Dispose.
                TextureEvaluator = Texture.CreateEvaluator(evaluatorFlags);
            }

            protected override void Dispose(bool disposing)
            {
                if (disposing)
                {
                    // The using block disposes the old evaluator after the field is cleared, and
                    // it tolerates a null.
                    using (TextureEvaluator)
                        TextureEvaluator = null;
                }
                base.Dispose(disposing);
            }

            public override Color4f GetColor(Point3d uvw, Vector3d duvwdx, Vector3d duvwdy)
            {
                return TextureEvaluator.GetColor(uvw, duvwdx, duvwdy);
            }
        }
    }

    public static class FilterExtensions
    {
        public static double Fraction(this double nr)
        {
            // Keeps the sign of the input: 2.75 gives 0.75 and -2.75 gives -0.75.
            return nr >= 0 ? nr - Math.Floor(nr) : nr - Math.Ceiling(nr);
        }
    }
}
