// Stand-in for the host's instancedefinition table change event data.
using System;

namespace Rhino.DocObjects.Tables
{
  public class InstanceDefinitionTableEventArgs : EventArgs
  {
    internal InstanceDefinitionTableEventArgs(RhinoDoc doc, InstanceDefinitionTableEventType eventType, int index, InstanceDefinition oldState, InstanceDefinition newState)
    {
      Document = doc; EventType = eventType; InstanceDefinitionIndex = index; OldState = oldState; NewState = newState;
    }
    public RhinoDoc Document { get; }
    public uint DocumentSerialNumber => Document?.RuntimeSerialNumber ?? 0;
    public InstanceDefinitionTableEventType EventType { get; }
    public int InstanceDefinitionIndex { get; }
    public int Index => InstanceDefinitionIndex;
    public InstanceDefinition OldState { get; }
    public InstanceDefinition NewState { get; }
    public InstanceDefinition OldSettings => OldState;
  }
}
