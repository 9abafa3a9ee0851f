// Stand-in for the host's group table change event data.
using System;

namespace Rhino.DocObjects.Tables
{
  public class GroupTableEventArgs : EventArgs
  {
    internal GroupTableEventArgs(RhinoDoc doc, GroupTableEventType eventType, int index, Group oldState, Group newState)
    {
      Document = doc; EventType = eventType; GroupIndex = index; OldState = oldState; NewState = newState;
    }
    public RhinoDoc Document { get; }
    public uint DocumentSerialNumber => Document?.RuntimeSerialNumber ?? 0;
    public GroupTableEventType EventType { get; }
    public int GroupIndex { get; }
    public Group OldState { get; }
    public Group NewState { get; }
  }
}
