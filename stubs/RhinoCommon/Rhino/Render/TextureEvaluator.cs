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
    /// <summary>The colour at the texture coordinates, given back through the reference.</summary>
    public bool GetColor(Point3d uvw, Vector3d duvwdx, Vector3d duvwdy, ref Color4f color) { color = GetColor(uvw, duvwdx, duvwdy); return true; }

    public void Dispose() { Dispose(true); GC.SuppressFinalize(this); }
    protected virtual void Dispose(bool disposing) { }
  }
}
