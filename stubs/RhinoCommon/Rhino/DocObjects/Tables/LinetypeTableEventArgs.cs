// Stand-in for the host's linetype table change event data.
using System;

namespace Rhino.DocObjects.Tables
{
  public class LinetypeTableEventArgs : EventArgs
  {
    internal LinetypeTableEventArgs(RhinoDoc doc, LinetypeTableEventType eventType, int index, Linetype oldState, Linetype newState)
    {
      Document = doc; EventType = eventType; Index = index; OldState = oldState; NewState = newState;
    }
    public RhinoDoc Document { get; }
    public uint DocumentSerialNumber => Document?.RuntimeSerialNumber ?? 0;
    public LinetypeTableEventType EventType { get; }
    public int Index { get; }
    public Linetype OldState { get; }
    public Linetype NewState { get; }
    public Linetype OldSettings => OldState;
  }
}
