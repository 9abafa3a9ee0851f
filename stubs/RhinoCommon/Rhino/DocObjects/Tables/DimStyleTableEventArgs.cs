// Stand-in for the host's dimstyle table change event data.
using System;

namespace Rhino.DocObjects.Tables
{
  public class DimStyleTableEventArgs : EventArgs
  {
    internal DimStyleTableEventArgs(RhinoDoc doc, DimStyleTableEventType eventType, int index, DimensionStyle oldState, DimensionStyle newState)
    {
      Document = doc; EventType = eventType; Index = index; OldState = oldState; NewState = newState;
    }
    public RhinoDoc Document { get; }
    public uint DocumentSerialNumber => Document?.RuntimeSerialNumber ?? 0;
    public DimStyleTableEventType EventType { get; }
    public int Index { get; }
    public DimensionStyle OldState { get; }
    public DimensionStyle NewState { get; }
    public DimensionStyle OldSettings => OldState;
  }
}
