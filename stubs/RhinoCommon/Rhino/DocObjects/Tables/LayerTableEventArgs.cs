// Stand-in for the host's layer table change event data.
using System;

namespace Rhino.DocObjects.Tables
{
  public class LayerTableEventArgs : EventArgs
  {
    internal LayerTableEventArgs(RhinoDoc doc, LayerTableEventType eventType, int index, Layer oldState, Layer newState)
    {
      Document = doc; EventType = eventType; LayerIndex = index; OldState = oldState; NewState = newState;
    }
    public RhinoDoc Document { get; }
    public uint DocumentSerialNumber => Document?.RuntimeSerialNumber ?? 0;
    public LayerTableEventType EventType { get; }
    public int LayerIndex { get; }
    public int Index => LayerIndex;
    public Layer OldState { get; }
    public Layer NewState { get; }
    public Layer OldSettings => OldState;
  }
}
