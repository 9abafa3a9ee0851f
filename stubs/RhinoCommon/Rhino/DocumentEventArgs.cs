// Stand-in for the host's document event data.
using System;

namespace Rhino
{
  public class DocumentEventArgs : EventArgs
  {
    internal DocumentEventArgs(RhinoDoc doc) { Document = doc; }
    public RhinoDoc Document { get; }
    public uint DocumentSerialNumber => Document?.RuntimeSerialNumber ?? 0;
    public int DocumentId => (int)DocumentSerialNumber;
  }
}
