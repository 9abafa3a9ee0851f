// Stand-in for the host's texture evaluator: the colour of a texture at a texture coordinate.
using System;
using Rhino.Display;
using Rhino.Geometry;

namespace Rhino.Render
{
  public abstract class TextureEvaluator : IDisposable
  {
    protected TextureEvaluator(RenderTexture.TextureEvaluatorFlags evaluatorFlags) { Flags = evaluatorFlags; }

    public RenderTexture.TextureEvaluatorFlags Flags { get; }

    public abstract Color4f GetColor(Point3d uvw, Vector3d duvwdx, Vector3d duvwdy);

    public void Dispose() { Dispose(true); GC.SuppressFinalize(this); }
    protected virtual void Dispose(bool disposing) { }
  }
}
