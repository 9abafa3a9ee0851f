// Stand-in for the host's event data for document data of a plug-in that no loaded plug-in reads.
using System;

namespace Rhino
{
  public class UnknownPlugInDataEventArgs : EventArgs
  {
    internal UnknownPlugInDataEventArgs(RhinoDoc doc, Guid plugInId) { Document = doc; PlugInId = plugInId; }
    public RhinoDoc Document { get; }
    /// <summary>The id of the plug-in that wrote the data.</summary>
    public Guid PlugInId { get; }
  }
}
