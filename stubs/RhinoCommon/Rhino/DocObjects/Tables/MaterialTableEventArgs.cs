// Stand-in for the host's material table change event data.
using System;

namespace Rhino.DocObjects.Tables
{
  public class MaterialTableEventArgs : EventArgs
  {
    internal MaterialTableEventArgs(RhinoDoc doc, MaterialTableEventType eventType, int index, Material oldState, Material newState)
    {
      Document = doc; EventType = eventType; Index = index; OldState = oldState; NewState = newState;
    }
    public RhinoDoc Document { get; }
    public uint DocumentSerialNumber => Document?.RuntimeSerialNumber ?? 0;
    public MaterialTableEventType EventType { get; }
    public int Index { get; }
    public Material OldState { get; }
    public Material NewState { get; }
    public Material OldSettings => OldState;
  }
}
