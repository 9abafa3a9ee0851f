// Stand-in for the host's report of an object's visual analysis mode turned on or off.
using System;

namespace Rhino.DocObjects
{
  public class RhinoObjectAnalysisModeChangedEventArgs : EventArgs
  {
    internal RhinoObjectAnalysisModeChangedEventArgs(RhinoObject obj, Guid modeId, bool enabled) { RhinoObject = obj; AnalysisModeId = modeId; Enabled = enabled; }
    public RhinoObject RhinoObject { get; }
    public Guid AnalysisModeId { get; }
    public bool Enabled { get; }
    public uint DocumentSerialNumber => RhinoObject?.Document?.RuntimeSerialNumber ?? 0;
    public Guid ObjectId => RhinoObject?.Id ?? Guid.Empty;
  }
}
