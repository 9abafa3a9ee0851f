// Stand-in for the host's event data of a changed render property (sun, skylight, render settings).
using System;

namespace Rhino.Render
{
  public class RenderPropertyChangedEvent : EventArgs
  {
    internal RenderPropertyChangedEvent(RhinoDoc doc, int context) { Document = doc; Context = context; }
    public RhinoDoc Document { get; }
    public int Context { get; }
  }
}
