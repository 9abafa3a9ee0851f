/*
 * Defines a render texture that shows its base texture with the red, green and blue channels
 * inverted and alpha kept. It is registered under a fixed Guid as private, built-in content. Its
 * evaluator takes the colour from the base texture's evaluator and subtracts each colour channel
 * from 1.
 */
using System.Runtime.InteropServices;
using Rhino.Geometry;
using Rhino.Render;

namespace IOComponents.Rhinoceros.Render.Types
{
    [Guid("7C593E51-C7A7-4A8D-9857-4F8123DAE670")]
    [CustomRenderContent("", false, "General", false, false, false,
        Category = "General", IsElevated = false, IsBuiltIn = true, ImageBased = true, IsPrivate = true)]
    public sealed class InvertTexture : FilterTextureBase
    {
        public InvertTexture()
        {
        }

        public InvertTexture(RenderTexture texture) : base(texture)
        {
        }

        public override string TypeName => "Invert Texture";

        public override string TypeDescription => "Invert Texture";

        public override TextureEvaluator CreateEvaluator(TextureEvaluatorFlags evaluatorFlags)
        {
            // Without a base texture, this falls back to the base class evaluator, which returns
            // an empty colour.
            if (BaseTexture is { } baseTexture)
                return new Evaluator(evaluatorFlags, baseTexture);
            return base.CreateEvaluator(evaluatorFlags);
        }

        class Evaluator : TextureFilterEvaluator
        {
            public Evaluator(TextureEvaluatorFlags evaluatorFlags, RenderTexture texture) : base(evaluatorFlags, texture)
            {
            }

            public override Rhino.Display.Color4f GetColor(Point3d uvw, Vector3d duvwdx, Vector3d duvwdy)
            {
                var c = base.GetColor(uvw, duvwdx, duvwdy);
                // For example, (0.2, 0.5, 1.0, 0.8) becomes (0.8, 0.5, 0.0, 0.8).
                return new Rhino.Display.Color4f(1 - c.R, 1 - c.G, 1 - c.B, c.A);
            }
        }
    }
}
