// Stand-in for the host object manager's reading of a transform: whether it mirrors.
using Rhino.Geometry;

namespace Rhino.UI.ObjectManager
{
  public class TransformHelper
  {
    readonly Transform m_xform;
    public TransformHelper(Transform xform) { m_xform = xform; }
    /// <summary>True when the transform reverses handedness: the determinant of its 3x3 part is negative.</summary>
    public bool IsMirror
    {
      get
      {
        var m = m_xform;
        double det = m.M00 * (m.M11 * m.M22 - m.M12 * m.M21) - m.M01 * (m.M10 * m.M22 - m.M12 * m.M20) + m.M02 * (m.M10 * m.M21 - m.M11 * m.M20);
        return det < 0;
      }
    }
  }
}
