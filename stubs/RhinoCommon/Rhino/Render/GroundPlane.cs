// Stand-in for the host's ground plane settings.
using System;

namespace Rhino.Render
{
  public class GroundPlane : IDisposable
  {
    public bool Enabled { get; set; }
    public bool ShowUnderside { get; set; }
    public double Altitude { get; set; }
    public bool AutoAltitude { get; set; } = true;
    public bool ShadowOnly { get; set; } = true;
    public Guid MaterialId { get; set; }
    public Geometry.Vector2d TextureOffset { get; set; }
    public Geometry.Vector2d TextureSize { get; set; } = new Geometry.Vector2d(1, 1);
    public double TextureRotation { get; set; }
    /// <summary>Whether the texture offset (and size) keep their x and y equal when one is edited.</summary>
    public bool TextureOffsetLocked { get; set; }
    public bool TextureSizeLocked { get; set; } = true;
    public void Dispose() { }
  }
}
