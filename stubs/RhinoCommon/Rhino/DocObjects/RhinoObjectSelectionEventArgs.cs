// Stand-in for the host's selection event data.
using System;

namespace Rhino.DocObjects
{
  public class RhinoObjectSelectionEventArgs : EventArgs
  {
    internal RhinoObjectSelectionEventArgs(RhinoDoc doc, bool selected, RhinoObject[] objects) { Document = doc; Selected = selected; RhinoObjects = objects; }
    public RhinoDoc Document { get; }
    public bool Selected { get; }
    public RhinoObject[] RhinoObjects { get; }
  }
}
