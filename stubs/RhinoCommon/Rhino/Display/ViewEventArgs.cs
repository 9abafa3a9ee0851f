// Stand-in for the host's view event data.
using System;

namespace Rhino.Display
{
  public class ViewEventArgs : EventArgs
  {
    internal ViewEventArgs(RhinoView view) { View = view; }
    public RhinoView View { get; }
  }
}
