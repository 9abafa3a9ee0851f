// Stand-in for the host's render preview appearance: the rotation and scale a preview scene is shown with.
using System;

namespace Rhino.Render
{
  public sealed class PreviewAppearance : IDisposable
  {
    public enum RotationTypes { Camera = 0, Object = 1 }

    double m_rotation_x, m_rotation_y;

    /// <summary>The appearance of the content's preview (the content itself is not read).</summary>
    public PreviewAppearance(IntPtr renderContent) { }

    public double RotationX() { return m_rotation_x; }
    public double RotationY() { return m_rotation_y; }
    public void SetRotationX(double angle) { m_rotation_x = angle; }
    public void SetRotationY(double angle) { m_rotation_y = angle; }
    public RotationTypes RotationType() { return RotationTypes.Object; }
    public double Scale { get; set; } = 1.0;

    public void Dispose() { }
  }
}
