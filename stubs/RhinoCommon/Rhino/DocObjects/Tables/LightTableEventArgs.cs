// Stand-in for the host's light table change event data.
using System;

namespace Rhino.DocObjects.Tables
{
  public class LightTableEventArgs : EventArgs
  {
    internal LightTableEventArgs(RhinoDoc doc, LightTableEventType eventType, int index, Geometry.Light oldState, LightObject newState)
    {
      Document = doc; EventType = eventType; LightIndex = index; OldState = oldState; NewState = newState;
    }
    public RhinoDoc Document { get; }
    public uint DocumentSerialNumber => Document?.RuntimeSerialNumber ?? 0;
    public LightTableEventType EventType { get; }
    public int LightIndex { get; }
    public int Index => LightIndex;
    public Geometry.Light OldState { get; }
    /// <summary>The light as it now stands in the document.</summary>
    public LightObject NewState { get; }
    public Geometry.Light OldSettings => OldState;
  }
}
