// Stand-in for the host's sectionstyle table change event data.
using System;

namespace Rhino.DocObjects.Tables
{
  /// <summary>
  /// Holds the document, kind, index and both states of one section style change.
  /// </summary>
  public class SectionStyleTableEventArgs : EventArgs
  {
    internal SectionStyleTableEventArgs(RhinoDoc doc, SectionStyleTableEventType eventType, int index, SectionStyle oldState, SectionStyle newState)
    {
      Document = doc; EventType = eventType; Index = index; OldState = oldState; NewState = newState;
    }
    public RhinoDoc Document { get; }
    public uint DocumentSerialNumber => Document?.RuntimeSerialNumber ?? 0;
    public SectionStyleTableEventType EventType { get; }
    public int Index { get; }
    public SectionStyle OldState { get; }
    public SectionStyle NewState { get; }
    public SectionStyle OldSettings => OldState;
  }
}
