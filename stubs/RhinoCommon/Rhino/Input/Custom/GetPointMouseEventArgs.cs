// Stand-in for the host's mouse event data of a point getter.
using System;
using Rhino.Geometry;

namespace Rhino.Input.Custom
{
  public class GetPointMouseEventArgs : EventArgs
  {
    internal GetPointMouseEventArgs(GetPoint source, Point3d point) { Source = source; Point = point; }
    public GetPoint Source { get; }
    public Point3d Point { get; }
    /// <summary>
    /// Active viewport and fixed values; RhinoCommon gives the event's real ones.
    /// </summary>
    public Display.RhinoViewport Viewport => RhinoDoc.ActiveDoc.Views.ActiveView.ActiveViewport;
    public System.Drawing.Point WindowPoint => System.Drawing.Point.Empty;
    public bool ShiftKeyDown => false;
    public bool ControlKeyDown => false;
    public bool LeftButtonDown => false;
    public bool Cancel { get; set; }
  }
}
