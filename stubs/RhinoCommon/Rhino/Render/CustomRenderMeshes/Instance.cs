// Stand-in for the host's custom render mesh instance: a mesh with its material and placement.
using System;
using Rhino.Geometry;

namespace Rhino.Render.CustomRenderMeshes
{
  public class Instance : IDisposable
  {
    public Mesh Mesh { get; set; }
    public RenderMaterial Material { get; set; }
    public Transform Transform { get; set; } = Transform.Identity;
    public bool IsViewDependent { get; set; }
    public bool IsRequestingPlugInDependent { get; set; }
    public bool IsForcedMaterial { get; set; }

    public void Dispose()
    {
      Mesh = null;
      Material = null;
    }
  }
}
