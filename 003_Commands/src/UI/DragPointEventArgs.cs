using System;
using Rhino.Geometry;

namespace Commands.UI
{
  /// <summary>
  /// Data of DragMatchPointGetPoint.OnPointDrag: the picker, the point under the mouse and the
  /// parameter of the point on the curve the picker is held to.
  /// </summary>
  public class DragPointEventArgs : EventArgs
  {
    public DragPointEventArgs(DragMatchPointGetPoint getPoint, Point3d point, double curveParameter)
    {
      GetPoint = getPoint;
      Point = point;
      CurveParameter = curveParameter;
    }

    public DragMatchPointGetPoint GetPoint { get; }
    public Point3d Point { get; }
    public double CurveParameter { get; }
  }
}
