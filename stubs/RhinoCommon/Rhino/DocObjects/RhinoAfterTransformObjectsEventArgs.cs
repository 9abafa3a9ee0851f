// Stand-in for the host's event data sent after objects are transformed.
using System;

namespace Rhino.DocObjects
{
  public class RhinoAfterTransformObjectsEventArgs : EventArgs
  {
    internal RhinoAfterTransformObjectsEventArgs(int objectCount, bool copied) { ObjectCount = objectCount; ObjectsWereCopied = copied; }
    /// <summary>Pairs the before and after events of one transform.</summary>
    public uint TransformEventId { get; internal set; }
    public int ObjectCount { get; }
    public bool ObjectsWereCopied { get; }
  }
}
