// Stand-in for the host's draw event data: the pipeline draws nothing.
using System;

namespace Rhino.Display
{
  public class DrawEventArgs : EventArgs
  {
    internal DrawEventArgs(DisplayPipeline display, RhinoDoc doc) { Display = display; RhinoDoc = doc; }
    public DisplayPipeline Display { get; }
    public RhinoDoc RhinoDoc { get; }
    public RhinoViewport Viewport => RhinoDoc?.Views.ActiveView?.ActiveViewport;
  }
}
