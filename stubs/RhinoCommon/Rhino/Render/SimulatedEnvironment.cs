// Stand-in for the host's simulated (simple) environment.
using System;
using System.Drawing;

namespace Rhino.Render
{
  public class SimulatedEnvironment : IDisposable
  {
    public enum BackgroundProjections { Planar = 0, Spherical = 1, Emap = 2, Box = 3, Automatic = 4, LightProbe = 5, CubeMap = 6, VerticalCrossCubeMap = 7, HorizontalCrossCubeMap = 8, Hemispherical = 9 }
    public Color BackgroundColor { get; set; } = Color.Black;
    public BackgroundProjections BackgroundProjection { get; set; } = BackgroundProjections.Automatic;
    /// <summary>
    /// This frees nothing, unlike RhinoCommon's, which releases native memory.
    /// </summary>
    public void Dispose() { }
  }
}
