// Stand-in for the host's preview scene: the rotation and scale the content is shown at.
using System;

namespace Rhino.Render
{
  public class PreviewSceneServer : IDisposable
  {
    public PreviewSceneServer(SceneServerData data)
    {
      if (data?.Appearance != null) { ApplyRotation(data.Appearance.RotationX(), data.Appearance.RotationY(), data.Appearance.RotationType()); Scale = data.Appearance.Scale; }
    }
    public double RotationX { get; private set; }
    public double RotationY { get; private set; }
    public double Scale { get; private set; } = 1.0;
    public void ApplyRotation(double x, double y, PreviewAppearance.RotationTypes type) { RotationX = x; RotationY = y; }
    public void SetSceneScale(double scale) { Scale = scale; }
    public void Dispose() { }
  }
}
