// Stand-in for the host's event data sent before objects are transformed.
using System;

namespace Rhino.DocObjects
{
  public class RhinoTransformObjectsEventArgs : EventArgs
  {
    internal RhinoTransformObjectsEventArgs(Geometry.Transform xform, RhinoObject[] objects, bool copy) { Transform = xform; Objects = objects; ObjectsWillBeCopied = copy; }
    public Geometry.Transform Transform { get; }
    public RhinoObject[] Objects { get; }
    /// <summary>Pairs the before and after events of one transform.</summary>
    public uint TransformEventId { get; internal set; }
    public int ObjectCount => Objects?.Length ?? 0;
    public bool ObjectsWillBeCopied { get; }
  }
}
