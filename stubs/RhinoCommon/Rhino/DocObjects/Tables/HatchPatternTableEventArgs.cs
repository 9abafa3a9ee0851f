// Stand-in for the host's hatchpattern table change event data.
using System;

namespace Rhino.DocObjects.Tables
{
  public class HatchPatternTableEventArgs : EventArgs
  {
    internal HatchPatternTableEventArgs(RhinoDoc doc, HatchPatternTableEventType eventType, int index, HatchPattern oldState, HatchPattern newState)
    {
      Document = doc; EventType = eventType; Index = index; OldState = oldState; NewState = newState;
    }
    public RhinoDoc Document { get; }
    public uint DocumentSerialNumber => Document?.RuntimeSerialNumber ?? 0;
    public HatchPatternTableEventType EventType { get; }
    public int Index { get; }
    public HatchPattern OldState { get; }
    public HatchPattern NewState { get; }
    public HatchPattern OldSettings => OldState;
  }
}
