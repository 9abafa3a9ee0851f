// Stand-in for the host's base of objects that hand custom render meshes to the renderer (nothing renders here).
using System;

namespace Rhino.Render.CustomRenderMeshes
{
    public abstract class RenderMeshProvider
    {
        protected RenderMeshProvider() { }
    }
}
